using System.IO;
using System.Xml.Serialization;

namespace DalneTec.SST.Common
{
    /// <summary>
    /// The licence key and the name it is licensed to, kept as an XML file.
    /// </summary>
    public class LicenseConfiguration
    {
        public string LicenseCode { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }

        public static LicenseConfiguration LoadFromFile(string path)
        {
            using (FileStream stream = File.OpenRead(path))
            {
                // A nil root reads as a configuration with no key, so the trial decides.
                return (LicenseConfiguration)new XmlSerializer(typeof(LicenseConfiguration)).Deserialize(stream) ?? new LicenseConfiguration();
            }
        }

        public void SaveToFile(string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            using (FileStream stream = File.Create(path))
            {
                new XmlSerializer(typeof(LicenseConfiguration)).Serialize(stream, this);
            }
        }
    }
}
