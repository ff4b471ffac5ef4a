using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;

namespace DalneTec.SST.Common
{
    /// <summary>
    /// The trial store: one usage record per application, kept as an XML file.
    /// </summary>
    public class ApplicationUsageConfiguration
    {
        public List<SSTApplicationUsageDataType> ApplicationUsageData { get; } = new List<SSTApplicationUsageDataType>();

        public static ApplicationUsageConfiguration LoadFromFile(string path)
        {
            using (FileStream stream = File.OpenRead(path))
            {
                return (ApplicationUsageConfiguration)new XmlSerializer(typeof(ApplicationUsageConfiguration)).Deserialize(stream);
            }
        }

        public void SaveToFile(string path)
        {
            using (FileStream stream = File.Create(path))
            {
                new XmlSerializer(typeof(ApplicationUsageConfiguration)).Serialize(stream, this);
            }
        }
    }

    /// <summary>
    /// One application's trial: when it was first run and how many hours it has run.
    /// </summary>
    public class SSTApplicationUsageDataType
    {
        public string ApplicationName { get; set; }
        public DateTime FirstUsageDate { get; set; }
        public int NoOfHoursRun { get; set; }
        public bool IsTrialExpired { get; set; }
    }
}
