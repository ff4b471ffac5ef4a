/*
 * Holds one measurement location as an XML-serializable record: name, ID, emissivity, window
 * correction with its enable flag, and notes. A preview image and fixed short labels are kept out
 * of the XML. The constructor loads an embedded default image, and LoadImage replaces it from a
 * path.
 */
using System.Xml.Serialization;
using System;
using System.Windows.Media.Imaging;
using System.IO;


namespace CyclopsLogger
{
    /// <summary>
    /// XmlSerializer creates instances through the parameterless constructor, so every deserialized
    /// Location also loads the default image.
    /// </summary>
    [XmlRoot("Location")]
    public class Location
    {
        #region properties

        /// <summary>
        /// The name of the location
        /// </summary>
        [XmlElement("Name")]
        public string Name { get; set; }

        /// <summary>
        /// The ID of the location
        /// </summary>
        [XmlElement("ID")]
        public string ID { get; set; }
	
        /// <summary>
        /// The emissivity of the location
        /// </summary>
        [XmlElement("Emissivity")]
        public float Emissivity
        {
            get
            {
                return mEmissivity;
            }
            set
            {
                mEmissivity = value;
            }
        }
	
        /// <summary>
        /// The window correction of the location
        /// </summary>
        [XmlElement("WindowCorrection")]
        public float WindowCorrection
        {
            get
            {
                return mWindowCorrection;
            }
            set
            {
                mWindowCorrection = value;
            }
        }

        /// <summary>
        /// The flag if the window correction is enabled
        /// </summary>
        [XmlElement("WindowEnabled")]
        public bool WindowEnabled { get; set; }

        /// <summary>
        /// Notes for the location
        /// </summary>
        [XmlElement("Notes")]
        public string Notes { get; set; }

        [XmlIgnore]
        public string EmissivityTxt { get { return "E"; } }

        /// <summary>
        /// Excluded from XML and marked CsvIgnore, since the image is set at runtime through the
        /// constructor or LoadImage.
        /// </summary>
        [XmlIgnore]
        [CsvIgnore]
        public BitmapImage LocationImage { get; set; }

        [XmlIgnore]
        public string EmissivityLabel { get { return "E"; } }

        [XmlIgnore]
        public string WindowLabel { get { return "W"; } }

        #endregion

        #region member variables

        /// <summary>
        /// Both factors default to 1.0, which also applies when the element is missing from the
        /// XML, because the serializer sets only the elements present.
        /// </summary>
        private float mEmissivity = 1.0f;
        private float mWindowCorrection = 1.0f;

        #endregion

        #region constructor
        public Location()
        {
            // Reads the default picture from the assembly's embedded resources by its full
            // manifest name.
            Stream manifestResourceStream = System.Reflection.Assembly.GetExecutingAssembly().
                            GetManifestResourceStream("CyclopsLogger.Images.DefaultLocation.png");

            // Properties set between BeginInit and EndInit take effect together when EndInit runs.
            BitmapImage image = new BitmapImage();
            image.BeginInit();
            image.StreamSource = manifestResourceStream;
            image.EndInit();

            LocationImage = image;
        }
        #endregion

        #region public methods

        /// <summary>
        /// Returns, for example, "L1, Pipe, E, 0.95" for ID L1, name Pipe and emissivity 0.95; the
        /// number's format follows the current culture.
        /// </summary>
        public override string ToString()
        {
            return ID + ", " + Name + ", E, " + Emissivity;
        }

        public void LoadImage(string pathImage)
        {
            BitmapImage image = new BitmapImage();
            image.BeginInit();
            // RelativeOrAbsolute accepts both full file paths and relative paths.
            Uri uriSource = new Uri(pathImage, UriKind.RelativeOrAbsolute);
            image.UriSource = uriSource;
            // Decodes at 200 pixels wide, keeping the aspect ratio because no height is given,
            // which limits memory use for large photos.
            image.DecodePixelWidth = 200;
            image.EndInit();

            LocationImage = image;
        }

        public bool IsLocation
        {
            get { return mIsLocation; }
        }
        #endregion

        #region private members

        private readonly bool mIsLocation;
        #endregion
    }
}
