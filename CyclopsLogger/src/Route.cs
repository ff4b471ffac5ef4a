using System.Collections.ObjectModel;
using System.Xml.Serialization;

namespace CyclopsLogger
{
    /// <summary>
    /// A route as saved in the routes file (XmlSerializer of ObservableCollection&lt;Route&gt;):
    /// its settings and the locations visited on it. RouteMgrPlusPage converts it to and from the
    /// RouteItem rows it edits.
    /// </summary>
    [XmlRoot("Route")]
    public class Route
    {
        [XmlElement("Name")]
        public string Name { get; set; }

        [XmlElement("ID")]
        public string ID { get; set; }

        [XmlElement("UidString")]
        public string UidString { get; set; } = "";

        [XmlElement("Site")]
        public string Site { get; set; }

        [XmlElement("Emissivity")]
        public float Emissivity { get; set; } = 1.0f;

        [XmlElement("WindowCorrection")]
        public float WindowCorrection { get; set; } = 1.0f;

        [XmlElement("WindowEnabled")]
        public bool WindowEnabled { get; set; }

        [XmlElement("Notes")]
        public string Notes { get; set; }

        [XmlArray("LocationList")]
        public ObservableCollection<Location> LocationList { get; set; }

        /// <summary>
        /// The number of locations on the route.
        /// </summary>
        [XmlIgnore]
        public int NoLocations
        {
            get { return LocationList == null ? 0 : LocationList.Count; }
        }

        public Route()
        {
            LocationList = new ObservableCollection<Location>();
        }

        public override string ToString()
        {
            return ID + ", " + Name;
        }
    }
}
