using System;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;

namespace CyclopsLogger
{
    /// <summary>
    /// The model class that represents a measurement taken from a Cyclops device.
    /// It can be serialized into xml.
    /// All the shared properties that 
    /// all measurements taken from a Cyclops device have in this application
    /// are represented here.
    /// </summary>
    [XmlRoot("Measurement")]
    public class Measurement
    {
        /// <summary>
        /// The time when the measurement was taken.
        /// </summary>
        [XmlElement("Time")]
        public DateTime TimeStamp
        {
            get
            {
                return timeStamp;
            }
            set
            {
                timeStamp = value;
            }
        }
        /// <summary>
        /// The last temperature measurement taken when the measurement was taken.
        /// </summary>
        [XmlElement("Instant")]
        public float CurrentValue
        {
            get
            {
                return currentValue;
            }
            set
            {
                currentValue = value;
            }
        }
        /// <summary>
        /// The maximum temperature measurement taken since the request for a measurement was received by the Cyclops device.
        /// </summary>
        [XmlElement("Maximum")]
        public float MaxValue
        {
            get
            {
                return maxValue;
            }
            set
            {
                maxValue = value;
            }
        }
        /// <summary>
        /// The mean temperature measurement taken since the request for a measurement was received by the Cyclops device.
        /// </summary>
        [XmlElement("Mean")]
        public float MeanValue
        {
            get
            {
                return meanValue;
            }
            set
            {
                meanValue = value;
            }
        }
        /// <summary>
        /// The minimum temperature measurement taken since the request for a measurement was received by the Cyclops device.
        /// </summary>
        [XmlElement("Minimum")]
        public float MinValue
        {
            get
            {
                return minValue;
            }
            set
            {
                minValue = value;
            }
        }

        /// <summary>
        /// RateOfChange is never written or read back, so a reloaded measurement always has 0 here.
        /// </summary>
        [XmlIgnore]
        public float RateOfChange
        {
            get
            {
                return rateOfChange;
            }
            set
            {
                rateOfChange = value;
            }
        }
        /// <summary>
        /// The XmlElement names fix the file format, so renaming a property is harmless. Changing a
        /// name here makes values in older files be ignored, and they keep their defaults.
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
        [XmlElement("BackgroundCorrection")]
        public float BackgroundCorrection
        {
            get
            {
                return mBackgroundCorrection;
            }
            set
            {
                mBackgroundCorrection = value;
            }
        }
        [XmlElement("InstrumentType")]
        public string InstrumentType
        {
            get
            {
                return mInstrumentType;
            }
            set
            {
                mInstrumentType = value;
            }
        }
        [XmlElement("Route")]
        public string Route
        {
            get
            {
                return mRoute;
            }
            set
            {
                mRoute = value;
            }
        }
        [XmlElement("Location")]
        public string Location
        {
            get
            {
                return mLocation;
            }
            set
            {
                mLocation = value;
            }
        }
        /// <summary>
        /// XmlSerializer stores enum members by name, so renaming a TemperatureUnits member breaks
        /// reading existing files.
        /// </summary>
        [XmlElement("Units")]
        public CyclopsDevice.TemperatureUnits Units
        {
            get
            {
                return mTemperatureUnits;
            }
            set
            {
                mTemperatureUnits = value;
            }
        }
        /// <summary>
        /// DataMode has no initializer, so it holds the default of DataCode until set.
        /// </summary>
        [XmlElement("DataMode")]
        public DataCode DataMode
        {
            get;
            set;
        }
        /// <summary>
        /// XmlSerializer builds the object through the implicit parameterless constructor and sets
        /// only the elements present in the file. For any missing element, these initial values
        /// stay. new DateTime() is DateTime.MinValue.
        /// </summary>
        private DateTime timeStamp = new DateTime(); // time of measurement.. eg can =  0:0:0 at start of logging

        private float currentValue = 0.0F; // the current temperature
        private float maxValue = 0.0F; // the maximum temperature
        private float meanValue = 0.0F; // the mean temperature
        private float minValue = 0.0F; // the minimum temperature
        private float rateOfChange = 0.0F; // the rate of change of temperature
        /// <summary>
        /// Emissivity 1.0, window correction 1.0 and background correction 0.0 are what gets
        /// written unless the device settings are copied in.
        /// </summary>
        private float mEmissivity = 1.0f; // the emissivity setting of the device
        private float mWindowCorrection = 1.0f; //the window correction setting of the device        
        private float mBackgroundCorrection = 0.0f; // the background correction setting of the device
        private string mInstrumentType = "C100B"; // the instrument type string
        /// <summary>
        /// Route and Location start null. XmlSerializer then omits their elements, and reading them
        /// back leaves null.
        /// </summary>
        private String mRoute; // the route from device
        private String mLocation; //the location from device

        private CyclopsDevice.TemperatureUnits mTemperatureUnits = CyclopsDevice.TemperatureUnits.Celcius; // the temperature units setting of the device.
    }
}
