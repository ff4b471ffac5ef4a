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
                return (LicenseConfiguration)new XmlSerializer(typeof(LicenseConfiguration)).Deserialize(stream);
            }
        }

        public void SaveToFile(string path)
        {
            using (FileStream stream = File.Create(path))
            {
                new XmlSerializer(typeof(LicenseConfiguration)).Serialize(stream, this);
            }
        }
    }
}
