/*
 * Holds the logger's UI state for a Cyclops temperature device and connects the device, the screen
 * and the data files. Device data-change notifications are copied into notifying properties, and
 * each incoming reading becomes a Measurement: its units are converted, an optional background
 * correction is applied, running max/mean/min are worked out, and it is inserted newest-first into
 * MeasurementList. It may then be auto-saved to an XML or CSV file that rolls over by size or
 * entry count. Stored device memory is turned into a timestamped file, and that memory space can
 * then be erased. Most settings properties read and write the LoggerSettings object, which is
 * persisted to Settings.xml, with routes kept in their own XML file.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace CyclopsLogger
{
    /// <summary>
    /// Most public setters raise PropertyChanged through InvokePropertyChanged so bound views
    /// refresh. The lowercase value properties, DownloadFileName and IsLicenseExpired raise
    /// nothing.
    /// </summary>
    public class MyViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Environment.TickCount of the last ItemList append in AddValue(int), used to limit
        /// appends to one per 1000 ms.
        /// </summary>
        private int mLastItemListUpdateTick;
        private int Tnow;

        /// <summary>
        /// Running total behind CalculateMean, paired with mMeanSumCount. ClearData,
        /// ChangeLiveDataUnits, the reset-on-release branch of AddValue and RefreshMeasurementStats
        /// each reset or rebuild the pair.
        /// </summary>
        private double mMeanSum = 0;
        private CyclopsDevice m_Cyclops;
        /// <summary>
        /// Created again by CreateNewDataFile, and lazily by ReadValuesFromFile when still null.
        /// </summary>
        private XmlSerializer m_DataFileSerializer;
        private TextWriter m_DatafileStream;

        public delegate void ReadStoredDataDelegate();

        /// <summary>
        /// What AddValue(CyclopsMeasurement) did with a reading: 1 added it, 2 added it and
        /// converted the list to new units.
        /// </summary>
        public enum NewMeasurementResponse
        {
            Completed = 1,
            ReplacedLast = 2
        }

        /// <summary>
        /// Raised after ReadValuesFromFile has replaced MeasurementList with a file's contents, so
        /// listeners can redraw from the loaded list.
        /// </summary>
        public event ReadStoredDataDelegate ReadStoredDataEvent;

        public CyclopsDevice Cyclops
        {
            get { return m_Cyclops; }
        }

        /// <summary>
        /// Path of the file written by the last memory download. It is emptied when a download
        /// yields no entries, and LoadDownloadedData reads it.
        /// </summary>
        public string DownloadFileName { get; set; }

        /// <summary>
        /// ReadSettingsFromFile replaces this object wholesale, so code that kept a reference to
        /// the earlier instance will not see later changes. The settings-backed properties below
        /// read and write through it, and SaveSettingsToFile persists it.
        /// </summary>
        public Settings LoggerSettings = new Settings();
        /// <summary>
        /// Order matters: m_Cyclops and m_EZLocalize must exist before ReadSettingsFromFile. That
        /// method pushes the loaded units and language through the SelectedTempUnitsMode and
        /// SelectedLanguage setters, which read the device data and call the localizer.
        /// </summary>
        public MyViewModel(CyclopsDevice Cyclops)
        {
            m_Cyclops = Cyclops;
            m_Cyclops.ConfigChangedEvent += new CyclopsDevice.ConfigChangedDelegate(m_Cyclops_ConfigChangedEvent);
            m_EZLocalize = new EZLocalizeNS.EZLocalize(Application.Current.Resources, "en", null, "Languages\\", "InterfaceStrings");
            ReadSettingsFromFile();
            // Picks the first timestamped data file name and makes sure the data folder exists
            // before any auto-save.
            CreateNewDataFile();
            if (IsTimedModeEnabled)
            {
                SetTimedModeTimer(TimedModeInterval);
            }
            // These handlers are attached only after settings are loaded, so the property pushes
            // made during loading do not run through them.
            m_Cyclops.mCyclopsData.PropertyChanged += new PropertyChangedEventHandler(mCyclopsData_PropertyChanged);
            m_Cyclops.MemoryDownloadCompleted += new MemoryDownloadCompletedHandler(m_Cyclops_MemoryDownloadCompleted);
        }

        /// <summary>
        /// Converts the device's stored readings into Measurement entries and writes them to a new
        /// file named from the time and, when known, the route. It can then erase the device memory
        /// space they came from.
        /// </summary>
        void m_Cyclops_MemoryDownloadCompleted()
        {
            // An empty stored array (every slot null) ends here with DownloadFileName cleared, so
            // no earlier download is opened, and the device memory untouched.
            if (m_Cyclops.mCyclopsStoredData.Count(c => c != null) <= 0) // this means no data was found
            {
                DownloadFileName = string.Empty;
                return;
            }

            ObservableCollection<Measurement> DataList = new ObservableCollection<Measurement>();
            // Walks the stored array from its end to its start, so DataList[0] is the last
            // non-null slot of the array. That entry supplies the route for the file name and the
            // space to erase.
            for (int i = m_Cyclops.mCyclopsStoredData.Length - 1; i > -1; --i)
            {
                CyclopsMeasurement cmeas = m_Cyclops.mCyclopsStoredData[i];
                if (cmeas != null)
                {
                    Measurement meas = new Measurement();
                    meas.BackgroundCorrection = 0;
                    meas.CurrentValue = (float)cmeas.InstantTemp;
                    meas.Emissivity = cmeas.Emissivity;
                    meas.MaxValue = (float)cmeas.MaxTemp;
                    meas.MeanValue = (float)cmeas.MeanTemp;
                    meas.MinValue = (float)cmeas.MinTemp;
                    meas.TimeStamp = cmeas.MeasurementDateTime;
                    meas.WindowCorrection = cmeas.WindowTransmission;

                    // Space 0 and any space above 9 keep the space number as the route. Spaces 1
                    // to 9 start from the last four characters of the matching route ID. These are
                    // replaced by the Name of the first Route in RouteList whose UidString occurs
                    // in that ID.
                    switch (cmeas.CyclopsMemorySpace)
                    {
                        case 0: meas.Route = cmeas.CyclopsMemorySpace.ToString(); break;
                        case 1:
                            // For example, if RouteList has no Route whose UidString occurs in
                            // CyclopsRouteID1, Route stays as the ID's last four characters.
                            meas.Route = CyclopsRouteID1.Substring(CyclopsRouteID1.Length - 4, 4);
                            foreach(Route r in RouteList)
                            {
                                if(CyclopsRouteID1.Contains(r.UidString)) 
                                { 
                                    meas.Route = r.Name;
                                    break; 
                                }
                            }
                            break;
                        case 2:
                            meas.Route = CyclopsRouteID2.Substring(CyclopsRouteID2.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID2.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break; 
                        case 3:
                            meas.Route = CyclopsRouteID3.Substring(CyclopsRouteID3.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID3.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break;
                        case 4:
                            meas.Route = CyclopsRouteID4.Substring(CyclopsRouteID4.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID4.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break; 
                        case 5:
                            meas.Route = CyclopsRouteID5.Substring(CyclopsRouteID5.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID5.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break;
                        case 6:
                            meas.Route = CyclopsRouteID6.Substring(CyclopsRouteID6.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID6.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break; // Route 6
                        case 7:
                            meas.Route = CyclopsRouteID7.Substring(CyclopsRouteID7.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID7.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break;
                        case 8:
                            meas.Route = CyclopsRouteID8.Substring(CyclopsRouteID8.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID8.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break;
                        case 9:
                            meas.Route = CyclopsRouteID9.Substring(CyclopsRouteID9.Length - 4, 4);
                            foreach (Route r in RouteList)
                            {
                                if (CyclopsRouteID9.Contains(r.UidString))
                                {
                                    meas.Route = r.Name;
                                    break;
                                }
                            }
                            break;
                        default: 
                            meas.Route = cmeas.CyclopsMemorySpace.ToString(); 
                            break;
                    }
                    meas.Location = cmeas.SlotID;
                    meas.Units = cmeas.TempUnits;
                    meas.DataMode = cmeas.DataCode;
                    meas.InstrumentType = meas.InstrumentType.Replace("B", "L");
                    DataList.Add(meas);

                }
            }

            // Cleared first, so the name stays empty unless a file is actually written below.
            DownloadFileName = string.Empty;
            if (DataList.Count() > 0)
            {
               DownloadFileName = CreateNewFileName();
                if (DataList[0].Route.Length > 0 && DataList[0].Route != "0")
                {
                    // Need to add route to filename
                    string route = DataList[0].Route;
                    route = route.Replace(":", "_");
                    route = route.Replace("/", "_");
                    route = route.Replace(" ", "_");
                    if (DownloadFileName.Contains("xml"))
                    {
                        DownloadFileName = DownloadFileName.Replace(".xml", route + ".xml");
                    }
                    else
                    {
                        DownloadFileName = DownloadFileName.Replace(".csv", route + ".csv");
                    }
                }

                // The format comes from IsSaveFormatXML at the time of the download, which also
                // chose the extension in CreateNewFileName.
                SaveValuesToFile(DataList, DownloadFileName, IsSaveFormatXML);
            }

            // if erase selected, erase memory space (known only when an entry was downloaded)
            if (EraseAfterDownload && DataList.Count() > 0)
            {
                // Clears the memory space of the entry DataList[0] came from (the last stored
                // entry), and only spaces 0 to 9.
                int space = m_Cyclops.mCyclopsStoredData.Last(c => c != null).CyclopsMemorySpace;
                if (space >= 0 && space <= 9) { m_Cyclops.ClearCyclopsMemory(space); }

            }
        }


        /// <summary>
        /// Copies each changed device property into the view model property bound to the screen,
        /// chosen by PropertyName. Names not listed here, including ConnectionType, change nothing.
        /// </summary>
        void mCyclopsData_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "ConnectionType")
            {

            }
            else if (e.PropertyName == "CyclopsType")
            {
                // The suffix comes from CyclopsIsLType as it is at this moment: "L" when set,
                // otherwise "B". Any other device type gives "Unknown".
                switch (m_Cyclops.mCyclopsData.CyclopsType)
                {
                    case CyclopsDevice.CyclopsTypes.C055:
                        if (CyclopsIsLType) CyclopsType = "C055L";
                        else CyclopsType = "C055B";
                        // Only the C055 branch sets Meltmaster mode, and nothing in this handler
                        // clears it again.
                        IsMeltmasterMode = true;
                        break;
                    case CyclopsDevice.CyclopsTypes.C100:
                        if (CyclopsIsLType) CyclopsType = "C100L";
                        else CyclopsType = "C100B";
                        break;
                    case CyclopsDevice.CyclopsTypes.C160:
                        if (CyclopsIsLType) CyclopsType = "C160L";
                        else CyclopsType = "C160B";
                        break;
                    case CyclopsDevice.CyclopsTypes.C390:
                        if (CyclopsIsLType) CyclopsType = "C390L";
                        else CyclopsType = "C390B";
                        break;
                    default: CyclopsType = "Unknown"; break;
                }
            }
            else if (e.PropertyName == "SoftwareVersion")
            {
                CyclopsFirmwareVersion = m_Cyclops.mCyclopsData.SoftwareVersion;
            }
            else if (e.PropertyName == "CalibrationDate")
            {
                CyclopsCalibrationDate = m_Cyclops.mCyclopsData.CalibrationDate;
            }
            else if (e.PropertyName == "IsConnected")
            {
                CyclopsIsConnected = m_Cyclops.mCyclopsData.IsConnected;

            }
            else if (e.PropertyName == "Emissivity")
            {
                CyclopsEmissivity = m_Cyclops.mCyclopsData.Emissivity;
            }
            else if (e.PropertyName == "IsWindowCompEnabled")
            {
                CyclopsIsWindowCompEnabled = m_Cyclops.mCyclopsData.IsWindowCompEnabled;
            }
            else if (e.PropertyName == "WindowCompensation")
            {
                CyclopsWindowCompensation = m_Cyclops.mCyclopsData.WindowCompensation;
            }
            else if (e.PropertyName == "RouteID1")
            {
                CyclopsRouteID1 = m_Cyclops.mCyclopsData.RouteID1;
            }
            else if (e.PropertyName == "RouteID2")
            {
                CyclopsRouteID2 = m_Cyclops.mCyclopsData.RouteID2;
            }
            else if (e.PropertyName == "RouteID3")
            {
                CyclopsRouteID3 = m_Cyclops.mCyclopsData.RouteID3;
            }
            else if (e.PropertyName == "RouteID4")
            {
                CyclopsRouteID4 = m_Cyclops.mCyclopsData.RouteID4;
            }
            else if (e.PropertyName == "RouteID5")
            {
                CyclopsRouteID5 = m_Cyclops.mCyclopsData.RouteID5;
            }
            else if (e.PropertyName == "RouteID6")
            {
                CyclopsRouteID6 = m_Cyclops.mCyclopsData.RouteID6;
            }
            else if (e.PropertyName == "RouteID7")
            {
                CyclopsRouteID7 = m_Cyclops.mCyclopsData.RouteID7;
            }
            else if (e.PropertyName == "RouteID8")
            {
                CyclopsRouteID8 = m_Cyclops.mCyclopsData.RouteID8;
            }
            else if (e.PropertyName == "RouteID9")
            {
                CyclopsRouteID9 = m_Cyclops.mCyclopsData.RouteID9;
            }
            else if (e.PropertyName == "IsCyclopsLType")
            {
                CyclopsIsLType = m_Cyclops.mCyclopsData.IsCyclopsLType;
                // Turns an already set "B" type string into its "L" form, for example "C100B" to
                // "C100L". When the flag goes false, the string is left as it is.
                if (CyclopsIsLType)
                {
                    CyclopsType = CyclopsType.Replace('B', 'L');
                }
            }
            else if (e.PropertyName == "IsMeltmaster")
            {
                CyclopsIsMeltmaster = m_Cyclops.mCyclopsData.IsMeltmaster;
            }
            else if (e.PropertyName == "CyclopsTemperatureUnits")
            {
                // In the fixed unit modes the device's own units do not change the label. Even in
                // Instrument mode only the label changes here; the stored list is converted later,
                // when AddValue sees a reading in the new units.
                if (SelectedTempUnitsMode == TempUnitsMode.Instrument)
                {
                    if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Celcius)
                        Units = string.Format("\u00B0C");
                    else if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Fahrenheit)
                        Units = string.Format("\u00B0F");
                    else if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Kelvin)
                        Units = string.Format("K");
                    else if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Rankine)
                        Units = string.Format("\u00B0R");
                }
            }
            else if (e.PropertyName == "IsOutOfRange")
            {
                CyclopsIsOutOfRange = m_Cyclops.mCyclopsData.IsOutOfRange;
            }
            else if (e.PropertyName == "ProgressCount")
            {
                CyclopsProgressCount = m_Cyclops.mCyclopsData.ProgressCount;
            }
        }

        void m_Cyclops_ConfigChangedEvent()
        {
            
        }

        /// <summary>
        /// Writes the settings to disk when the object is finalized, so changes made through the
        /// settings properties are kept.
        /// </summary>
        ~MyViewModel()
        {
            SaveSettingsToFile();
        }

        /// <summary>
        /// Label shown beside the values, "°C" until a units mode is applied.
        /// </summary>
        private string unitsString = String.Format("\u00B0C");
        private string m_FilePathAndName = String.Empty;
        private bool m_AutoSavingEnabled = true;
        private ObservableCollection<string> _itemList = new ObservableCollection<string>();
        private ObservableCollection<Measurement> _measurementList = new ObservableCollection<Measurement>();
        private ObservableCollection<string> _deviceList = new ObservableCollection<string>();
        private ObservableCollection<Route> mRouteList = new ObservableCollection<Route>();
        private string cyclopsType = "C100B";
        private LoggerMode selectedLoggerMode;
        private System.Threading.Timer mTimedModeTimer;
        /// <summary>
        /// Ticks left before the next timed-mode trigger. SetTimedModeTimer and CheckTimeModeStatus
        /// reset it to TimedModeInterval.
        /// </summary>
        private int mTimedModeCount = 10;
        private bool mCyclopsIsConnected;
        private float mCyclopsEmissivity;
        private bool mCyclopsIsWindowCompEnabled;
        private float mCyclopsWindowCompensation;
        private CyclopsTemperatureCorrection mCyclopsCorrection = new CyclopsTemperatureCorrection();
        private bool mIsMeltmasterMode;
        private bool mCyclopsIsLType;
        private string mCyclopsFirmwareVersion = "V0.0";
        private string mCyclopsCalibrationDate = "00:00:00";
        private string mCyclopsRouteID1 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID2 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID3 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID4 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID5 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID6 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID7 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID8 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        private string mCyclopsRouteID9 = "ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ";
        /// <summary>
        /// Time the current timed-mode window opened. AddValue accepts a reading only within 1000
        /// ms of it.
        /// </summary>
        private DateTime mTimedModeAcquireTime;
        /// <summary>
        /// Set by TimedModeTimedout and cleared by the first reading AddValue accepts, so each
        /// window takes at most one reading.
        /// </summary>
        private bool mTimeModeWindowActive;
        public EZLocalizeNS.EZLocalize m_EZLocalize;
        private string mCurrentFilePathName;
        private bool mCyclopsIsMeltmaster;
        /// <summary>
        /// Everything written to the current CSV file. The whole collection is rewritten on each
        /// save, and it is cleared whenever a new file starts (CreateNewDataFile).
        /// </summary>
        private ObservableCollection<Measurement> CsvFileDataCollection = new ObservableCollection<Measurement>();
        private bool mCyclopsIsOutOfRange;
        private int mCyclopsProgressCount;
        private int mMeanSumCount;
        private bool mCyclopsSupports9Routes;

        /// <summary>
        /// Builds "CyclopsData" plus DateTime.Now in the current culture's default text, with ':',
        /// '/' and spaces turned into '_'. Other separators the culture uses stay as they are. It
        /// then adds ".xml" or ".csv" from IsSaveFormatXML and puts the result under FileLocation.
        /// Only the name is made; no file is created.
        /// </summary>
        public string CreateNewFileName()
        {
            string datetime = "CyclopsData";
            datetime += DateTime.Now.ToString();
            datetime = datetime.Replace(":", "_");
            datetime = datetime.Replace("/", "_");
            datetime = datetime.Replace(" ", "_");
            if (IsSaveFormatXML)
                datetime += ".xml";
            else
                datetime += ".csv";

            return Path.Combine(FileLocation, datetime);
        }

        /// <summary>
        /// Starts a new data file: a fresh name and an empty CSV buffer, so the next CSV auto-save
        /// does not carry rows from the previous file. The file itself is first written by
        /// AutoSaveDataToFile or a save method.
        /// </summary>
        public void CreateNewDataFile()
        {
            m_DataFileSerializer = new XmlSerializer(typeof(ObservableCollection<Measurement>));
            FilePathAndName = CreateNewFileName();
            CsvFileDataCollection.Clear();
            // FileLocation and LoggerSettings.DataFileLocation are the same value, so the folder
            // created here is the one the new name points into.
            if (!Directory.Exists(LoggerSettings.DataFileLocation))
            {
                Directory.CreateDirectory(LoggerSettings.DataFileLocation);
            }
            try
            {
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }


        }

        /// <summary>
        /// The ID "!" empties the list instead of being added; any other string, duplicates
        /// included, is appended.
        /// </summary>
        public void AddDevice(string deviceID)
        {
            if (deviceID == "!")
            {
                _deviceList.Clear();
            }
            else
            {
                _deviceList.Add(deviceID);
            }
            InvokePropertyChanged(new PropertyChangedEventArgs("DeviceList"));
        }

        /// <summary>
        /// The lowercase auto-properties store the values but raise no change notification. Only
        /// the capitalized wrappers below notify bindings.
        /// </summary>
        public float currentValue { get; set; }
        public float CurrentValue
        {
            get { return currentValue; }
            set
            {
                currentValue = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CurrentValue"));
            }
        }

        public float meanValue { get; set; }
        public float MeanValue
        {
            get { return meanValue; }
            set
            {
                meanValue = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MeanValue"));
            }
        }

        public float minValue { get; set; }
        public float MinValue
        {
            get { return minValue; }
            set
            {
                minValue = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MinValue"));
            }
        }

        public float maxValue { get; set; }
        public float MaxValue
        {
            get { return maxValue; }
            set
            {
                maxValue = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MaxValue"));
            }
        }

        /// <summary>
        /// Only a label. Setting it does not convert any values; SelectedTempUnitsMode does both.
        /// </summary>
        public string Units
        {
            get { return unitsString; }
            set
            {
                unitsString = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("Units"));
            }
        }

        /// <summary>
        /// The trend flags are stored in LoggerSettings, so they persist through
        /// SaveSettingsToFile.
        /// </summary>
        public bool MaxTrendEnabled
        {
            get { return LoggerSettings.MaxTrendEnabled; }
            set
            {
                LoggerSettings.MaxTrendEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MaxTrendEnabled"));
            }
        }

        public bool CurrentTrendEnabled
        {
            get { return LoggerSettings.CurrentTrendEnabled; }
            set
            {
                LoggerSettings.CurrentTrendEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CurrentTrendEnabled"));
            }
        }

        public bool MeanTrendEnabled
        {
            get { return LoggerSettings.MeanTrendEnabled; }
            set
            {
                LoggerSettings.MeanTrendEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MeanTrendEnabled"));
            }
        }
        public bool MinTrendEnabled
        {
            get { return LoggerSettings.MinTrendEnabled; }
            set
            {
                LoggerSettings.MinTrendEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MinTrendEnabled"));
            }
        }

        public bool ChartTimedModeEnabled
        { 
            get { return LoggerSettings.ChartTimedModeEnabled;  }
            set
            {
                LoggerSettings.ChartTimedModeEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("ChartTimedModeEnabled"));
            }
        
        }

        public bool EraseAfterDownload
        {
            get { return LoggerSettings.EraseCyclopsDataAfterDownload; }
            set
            {
                LoggerSettings.EraseCyclopsDataAfterDownload = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("EraseAfterDownload"));
            }
        }

        public string CyclopsType
        {
            get { return cyclopsType; }
            set
            {
                cyclopsType = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsType"));
            }
        }

        /// <summary>
        /// Changing the location affects only names made afterwards by CreateNewFileName; the
        /// current FilePathAndName stays as it is.
        /// </summary>
        public string FileLocation
        {
            get { return LoggerSettings.DataFileLocation; }
            set
            {
                LoggerSettings.DataFileLocation = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("FileLocation"));
            }
        }

        /// <summary>
        /// Target of auto-save. CreateNewDataFile replaces it, and so does
        /// SaveCurrentDataToFile(string) with the user's path.
        /// </summary>
        public string FilePathAndName
        {
            get { return m_FilePathAndName; }
            set
            {
                m_FilePathAndName = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("FilePathAndName"));
            }
        }

        public float BackgroundTemperature
        {
            get { return LoggerSettings.BackgroundTemperature; }
            set
            {
                LoggerSettings.BackgroundTemperature = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("BackgroundTemperature"));

            }
        }

        /// <summary>
        /// Turning timed mode on starts or restarts the countdown. Turning it off disposes the
        /// timer, so a later enable creates a new one.
        /// </summary>
        public bool IsTimedModeEnabled
        {
            get { return LoggerSettings.IsTimedModeEnabled; }
            set
            {
                LoggerSettings.IsTimedModeEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("IsTimedModeEnabled"));
                if (LoggerSettings.IsTimedModeEnabled)
                {
                    SetTimedModeTimer(LoggerSettings.TimedModeInterval);
                }
                else
                {
                    if (mTimedModeTimer != null)
                    {
                        mTimedModeTimer.Dispose();
                        mTimedModeTimer = null;
                    }
                }
            }
        }

        /// <summary>
        /// Reuses an existing timer and only restarts it. The countdown starts from
        /// TimedModeInterval whatever period is passed in.
        /// </summary>
        private void SetTimedModeTimer(int period)
        {
            if (mTimedModeTimer == null)
            {
                TimerCallback timerDelegate = new TimerCallback(CheckTimeModeStatus);
                mTimedModeTimer = new Timer(timerDelegate);
            }

            TimedModeCount = TimedModeInterval;
            // The first tick is immediate and later ticks come every 995 ms. With an interval of
            // 5, the ticks take the count 5→4→3→2→1→0, so the first trigger comes about 3.98 s
            // after start and later ones about every 4.98 s.
            mTimedModeTimer.Change(0, 995);
        }

        /// <summary>
        /// Runs on a thread-pool thread, not the UI thread, so the PropertyChanged events raised by
        /// TimedModeCount come from that thread.
        /// </summary>
        private void CheckTimeModeStatus(object state)
        {
            // While disconnected, the count is frozen rather than reset, and counting goes on from
            // the same value after reconnecting.
            if (!m_Cyclops.mCyclopsData.IsConnected) return;

            TimedModeCount = TimedModeCount - 1;
            if (TimedModeCount <= 0)
            {
                TimedModeCount = TimedModeInterval;
                TimedModeTimedout();
            }
            
        }

        /// <summary>
        /// Opens the acceptance window that AddValue checks and asks the device for a reading.
        /// </summary>
        private void TimedModeTimedout()
        {
            if (!m_Cyclops.mCyclopsData.IsConnected) return;
            // No trigger is sent while a file is being viewed; the countdown still restarts.
            if (SelectedLoggerMode == LoggerMode.File) return;



            // The window opens before the trigger, as a simulated reading arrives at once.
            mTimedModeAcquireTime = DateTime.Now;
            mTimeModeWindowActive = true;
            if (m_Cyclops.mCyclopsData.IsCyclopsLType) m_Cyclops.RemoteTrigger();
        }

        /// <summary>
        /// Saved in settings and used as the countdown length in ticks of about one second. A new
        /// value takes effect when the count next reloads.
        /// </summary>
        public int TimedModeInterval
        {
            get { return LoggerSettings.TimedModeInterval; }
            set
            {
                LoggerSettings.TimedModeInterval = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("TimedModeInterval"));
            }
        }

        public ObservableCollection<string> DeviceList
        {
            get { return _deviceList; }
        }

        public ObservableCollection<string> ItemList
        {
            get { return _itemList; }
        }
        [XmlElement(ElementName = "Measurements")]
        public ObservableCollection<Measurement> MeasurementList
        {
            get { return _measurementList; }
            set
            {
                _measurementList = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("MeasurementList"));
            }

        }

        /// <summary>
        /// The names here are used by the download handler to replace route IDs, and the list is
        /// saved and loaded by SaveRoutesToFile and ReadRoutesFromFile.
        /// </summary>
        [XmlElement(ElementName="Routes")]
        public ObservableCollection<Route> RouteList
        {
            get { return mRouteList; }
            set
            {
                mRouteList = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("RouteList"));
            }
        
        }
        /// <summary>
        /// Works out the label and the target units, converts the stored list to them, then stores
        /// the mode that GetCurrentUnits and ConvertTemperatureUnits read for later readings.
        /// </summary>
        public TempUnitsMode SelectedTempUnitsMode
        {
            get { return LoggerSettings.selectedTempUnitsMode; ; }
            set
            {
                CyclopsDevice.TemperatureUnits newUnits = CyclopsDevice.TemperatureUnits.Celcius;
                String newUnitsStr = String.Empty;
                switch (value)
                {
                    case TempUnitsMode.Celcius:
                        {
                            newUnitsStr = String.Format("\u00B0C");
                            newUnits = CyclopsDevice.TemperatureUnits.Celcius;
                            break;
                        }
                    case TempUnitsMode.Fahrenheit:
                        {
                            newUnitsStr = String.Format("\u00B0F");
                            newUnits = CyclopsDevice.TemperatureUnits.Fahrenheit;
                            break;
                        }
                    case TempUnitsMode.Kelvin:
                        {
                            newUnitsStr = String.Format("K");
                            newUnits = CyclopsDevice.TemperatureUnits.Kelvin;
                            break;
                        }
                    case TempUnitsMode.Rankine:
                        {
                            newUnitsStr = String.Format("\u00B0R");
                            newUnits = CyclopsDevice.TemperatureUnits.Rankine;
                            break;
                        }
                    // Instrument mode follows the device. If the device reports units not listed
                    // here, the label becomes an empty string.
                    case TempUnitsMode.Instrument:
                        if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Celcius)
                            newUnitsStr = String.Format("\u00B0C");
                        else if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Fahrenheit)
                            newUnitsStr = String.Format("\u00B0F");
                        else if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Kelvin)
                            newUnitsStr = String.Format("K");
                        else if (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits == CyclopsDevice.TemperatureUnits.Rankine)
                            newUnitsStr = String.Format("\u00B0R");
                        newUnits = m_Cyclops.mCyclopsData.CyclopsTemperatureUnits;
                        break;
                }
                // Conversion runs before the mode is stored; ChangeLiveDataUnits takes its target
                // from newUnits, not from the stored mode.
                ChangeLiveDataUnits(newUnits);
                Units = newUnitsStr;
                LoggerSettings.selectedTempUnitsMode = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("SelectedTempUnitsMode"));
            }
        }

        /// <summary>
        /// Converts all displayed measurements to appropriate units
        /// </summary>
        /// <param name="value"></param>
        private void ChangeLiveDataUnits(CyclopsDevice.TemperatureUnits value)
        {
            if (MeasurementList == null) return;
            // Each entry is converted from its own Units, so a list holding mixed units still ends
            // up all in the target units.
            for (int i = 0; i < MeasurementList.Count; i++)
            {
                if (MeasurementList[i].Units != value)
                {
                    if (MeasurementList[i].Units == CyclopsDevice.TemperatureUnits.Celcius)
                    {
                        if (value == CyclopsDevice.TemperatureUnits.Fahrenheit)
                            MeasurementList[i] = ConvertMeasurementCtoF(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Kelvin)
                            MeasurementList[i] = ConvertMeasurementCtoK(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Rankine)
                            MeasurementList[i] = ConvertMeasurementCtoR(MeasurementList[i]);
                    }
                    else if (MeasurementList[i].Units == CyclopsDevice.TemperatureUnits.Fahrenheit)
                    {
                        if (value == CyclopsDevice.TemperatureUnits.Celcius)
                            MeasurementList[i] = ConvertMeasurementFtoC(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Kelvin)
                            MeasurementList[i] = ConvertMeasurementFtoK(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Rankine)
                            MeasurementList[i] = ConvertMeasurementFtoR(MeasurementList[i]);
                    
                    }
                    else if (MeasurementList[i].Units == CyclopsDevice.TemperatureUnits.Kelvin)
                    {
                        if (value == CyclopsDevice.TemperatureUnits.Celcius)
                            MeasurementList[i] = ConvertMeasurementKtoC(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Fahrenheit)
                            MeasurementList[i] = ConvertMeasurementKtoF(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Rankine)
                            MeasurementList[i] = ConvertMeasurementKtoR(MeasurementList[i]);
                    
                    }
                    else if (MeasurementList[i].Units == CyclopsDevice.TemperatureUnits.Rankine)
                    {
                        if (value == CyclopsDevice.TemperatureUnits.Celcius)
                            MeasurementList[i] = ConvertMeasurementRtoC(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Fahrenheit)
                            MeasurementList[i] = ConvertMeasurementRtoF(MeasurementList[i]);
                        if (value == CyclopsDevice.TemperatureUnits.Kelvin)
                            MeasurementList[i] = ConvertMeasurementRtoK(MeasurementList[i]);
                    }
                    // Marks the entry as converted so that a later call does not convert it again.
                    MeasurementList[i].Units = value;
                }
            }
            // The live values are taken from the newest entry. The mean accumulator restarts at
            // that mean with a count of 1, so later running means treat all the earlier history as
            // a single reading. For example, a head mean of 200 followed by a reading of 210 gives
            // 205.
            if(MeasurementList.Count > 0)
            {
                CurrentValue = MeasurementList.First().CurrentValue;
                MaxValue = MeasurementList.First().MaxValue;
                MinValue = MeasurementList.First().MinValue;
                MeanValue = MeasurementList.First().MeanValue;
                mMeanSum = MeanValue;
                mMeanSumCount = 1;
            }
        }

        /// <summary>
        /// Set to File by ReadValuesFromFile and back to Live by InitialiseNewSearch.
        /// TimedModeTimedout sends no trigger while it is File.
        /// </summary>
        public LoggerMode SelectedLoggerMode
        {
            get { return selectedLoggerMode; }
            set
            {
                selectedLoggerMode = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("SelectedLoggerMode"));
            }
        }
        public int TimedModeCount
        {
            get { return mTimedModeCount; }
            set
            {
                mTimedModeCount = value; 
                InvokePropertyChanged(new PropertyChangedEventArgs("TimedModeCount"));
            }
        }
        /// <summary>
        /// Adds a value to ItemList at most once per 1000 ms of Environment.TickCount; calls in
        /// between are dropped.
        /// </summary>
        public void AddValue(int val)
        {
            if (System.Environment.TickCount >= mLastItemListUpdateTick + 1000)
            {
                mLastItemListUpdateTick = System.Environment.TickCount;
                _itemList.Add(val.ToString());
                InvokePropertyChanged(new PropertyChangedEventArgs("ItemList"));
                Measurement data = new Measurement();
                data.CurrentValue = val;
            }
        }


        /// <summary>
        /// Turns one device reading into a Measurement and returns 0 if the reading was not stored,
        /// or a NewMeasurementResponse value if it was. The live values are updated even for
        /// readings that are not stored.
        /// </summary>
        public int AddValue(CyclopsMeasurement val)
        {
            int ret = 0;

            // In timed mode only the first reading within 1000 ms of the window opening is taken.
            // Earlier readings, and readings after that second, are dropped and return 0, and the
            // first accepted reading closes the window.
            if (IsTimedModeEnabled)
            {
                if (mTimeModeWindowActive == false)
                    return ret;
                TimeSpan diff = DateTime.Now.Subtract(mTimedModeAcquireTime);
                if (diff.TotalMilliseconds > 1000)
                {
                    // exceeded 1-second window, ignore value
                    return ret;
                }
                mTimeModeWindowActive = false;
            }

            Measurement data = new Measurement();
            // A reading without its own time is stamped with the time it arrives here.
            if (val.MeasurementDateTime == DateTime.MinValue)
            {
                data.TimeStamp = DateTime.Now;
            }
            else
            {
                data.TimeStamp = val.MeasurementDateTime;
            }
            data.InstrumentType = CyclopsType;
            data.DataMode = val.DataCode;

            // Do a background temp correction to the data before adding to list
           
            if (LoggerSettings.IsBackgroundEnabled)
            {
                data.BackgroundCorrection = BackgroundTemperature;
                data.Emissivity = BackgroundEmissivity;
                data.WindowCorrection = BackgroundWindow;
                // The correction model comes from the type string. "Disconnected", "Unknown" or
                // any type not listed falls back to C100.
                if (CyclopsType.Contains("C055"))
                    mCyclopsCorrection.DeviceType = CyclopsTemperatureCorrection.CyclopsTypes.C055;
                else if (CyclopsType.Contains("C100"))
                    mCyclopsCorrection.DeviceType = CyclopsTemperatureCorrection.CyclopsTypes.C100;
                else if (CyclopsType.Contains("C160"))
                    mCyclopsCorrection.DeviceType = CyclopsTemperatureCorrection.CyclopsTypes.C160;
                else if (CyclopsType.Contains("C390"))
                    mCyclopsCorrection.DeviceType = CyclopsTemperatureCorrection.CyclopsTypes.C390;
                else
                    mCyclopsCorrection.DeviceType = CyclopsTemperatureCorrection.CyclopsTypes.C100;

                // Only the field named by DataCode is corrected. It is corrected in place on the
                // caller's CyclopsMeasurement, so the caller sees the corrected value afterwards.
                if (BackgroundTemperature > 0)
                {
                    switch (val.DataCode)
                    {
                        case DataCode.Instant: val.InstantTemp = (float)mCyclopsCorrection.CorrectTempForBackground(val.InstantTemp, BackgroundTemperature, BackgroundEmissivity, BackgroundWindow); break;
                        case DataCode.Average: val.MeanTemp = (float)mCyclopsCorrection.CorrectTempForBackground(val.MeanTemp, BackgroundTemperature, BackgroundEmissivity, BackgroundWindow); break;
                        case DataCode.Peak: val.MaxTemp = (float)mCyclopsCorrection.CorrectTempForBackground(val.MaxTemp, BackgroundTemperature, BackgroundEmissivity, BackgroundWindow); break;
                        case DataCode.Valley: val.MinTemp = (float)mCyclopsCorrection.CorrectTempForBackground(val.MinTemp, BackgroundTemperature, BackgroundEmissivity, BackgroundWindow); break;
                    }
                }
            }
            else
            {
                // Without background correction, the entry records the device's current emissivity
                // and window settings.
                data.Emissivity = CyclopsEmissivity;
                data.WindowCorrection = CyclopsWindowCompensation;
            }

            // Values are converted from the device's units into the selected units before any
            // statistics are worked out, so the running statistics stay in one unit system.
            data.CurrentValue = (float)ConvertTemperatureUnits(val.InstantTemp);
            // A MaxTemp of 0 or more means the reading brings the device's own statistics. These
            // are used unless the branches below overwrite them.
            if (val.MaxTemp >= 0)
            {
                data.MaxValue = (float)ConvertTemperatureUnits(val.MaxTemp);
                data.MeanValue = (float)ConvertTemperatureUnits(val.MeanTemp);
                data.MinValue = (float)ConvertTemperatureUnits(val.MinTemp);
            }
            // Only one of these three branches runs. With background correction or timed mode on,
            // device statistics can still be replaced by the reset or running-statistics branches
            // for Instant readings.
            if (val.MaxTemp > -1 && !LoggerSettings.IsBackgroundEnabled && !IsTimedModeEnabled)
            {
                // use Cyclops stats
                data.MaxValue = (float)ConvertTemperatureUnits(val.MaxTemp);
                data.MeanValue = (float)ConvertTemperatureUnits(val.MeanTemp);
                data.MinValue = (float)ConvertTemperatureUnits(val.MinTemp);
            }
            // else if Reset Stats on release is enabled then reset stats
            else if (m_Cyclops.mCyclopsData.ResetStatsOnTriggerRelease && !IsTimedModeEnabled)
            {
                // Each Instant reading starts the statistics again from itself, and the mean
                // accumulator restarts with it as its only sample.
                if (val.DataCode == DataCode.Instant)
                {
                    data.MaxValue = data.CurrentValue;
                    data.MeanValue = data.CurrentValue;
                    mMeanSum = data.MeanValue;
                    mMeanSumCount = 1;
                    data.MinValue = data.CurrentValue;
                }
            }
            // else if its an instant measurement then calculate max mean and min values
            else if (val.DataCode == DataCode.Instant)
            {
                // Running statistics are computed against the newest stored entry, before this
                // reading is inserted. Readings that the save filter below later drops have still
                // added to mMeanSum.
                data.MaxValue = CalculateMax(data.CurrentValue);
                data.MeanValue = CalculateMean(data.CurrentValue);
                data.MinValue = CalculateMin(data.CurrentValue);
            }
            // A reading's own emissivity, when given, replaces the value chosen above.
            if (val.Emissivity > -1)
            {
                data.Emissivity = val.Emissivity;
            }
            // Recorded per entry so that ChangeLiveDataUnits and the mismatch check below know
            // what each value is in.
            data.Units = GetCurrentUnits();
            // Make sure live values update even if not sending to file e.g. histogram mode
            CurrentValue = data.CurrentValue;
            MinValue = data.MinValue;
            MaxValue = data.MaxValue;
            MeanValue = data.MeanValue;
            // Only save when trigger pressed
            if (!LoggerSettings.IsTriggerPressedDataSaved &&
                val.ByteCode != PacketCode.ClassicHold &&
                    val.ByteCode != PacketCode.AdvancedPacket)
            {
                // With IsTriggerPressedDataSaved off, only release packets (ClassicHold, AdvancedPacket)
                // packets pass; with it on, every packet is stored. Skipped packets have still
                // updated the live values above.
                return ret;
            }
            // Newest first: index 0 is the latest entry, and the end of the list is the oldest.
            _measurementList.Insert(0, data);
            // If the oldest entry is in other units than this reading, the whole list is converted
            // and 2 is returned so the chart redraws every point. This happens, for example, when
            // the device's units change in Instrument mode.
            if (_measurementList.Last().Units != data.Units && _measurementList.Count > 1)
            {
                ret = (int)NewMeasurementResponse.ReplacedLast; // we have to update all points on the chart
                ChangeLiveDataUnits(data.Units);
            }
            else
            {
                ret = (int)NewMeasurementResponse.Completed;
            }
            // Auto-save runs after the list change; it writes only this entry, not the whole list.
            if (IsAutoSaveEnabled)
            {   
                AutoSaveDataToFile(data);
            }

            InvokePropertyChanged(new PropertyChangedEventArgs("MeasurementList"));

            return ret;
        }

        /// <summary>
        /// Adds one measurement to the current data file. Before writing, it starts a new file when
        /// the format has changed, when the file is missing, or when a size or count limit is
        /// reached.
        /// </summary>
        private void AutoSaveDataToFile(Measurement measurement)
        {
            
            // The path's extension shows the format the current file was started in. A mismatch
            // with the setting starts a new file in the new format.
            if (IsSaveFormatXML && FilePathAndName.Contains(".csv"))
                    CreateNewDataFile();
            if(!IsSaveFormatXML && FilePathAndName.Contains(".xml"))
                    CreateNewDataFile();
            // A missing file is created holding an empty collection, so the XML path below has a
            // root element to insert into.
            if (!File.Exists(FilePathAndName))
            {
                // start a new file
                 ObservableCollection<Measurement> tempData = new ObservableCollection<Measurement>();
                 SaveValuesToFile(tempData, FilePathAndName, IsSaveFormatXML);
            }
            else
            {
                // check the file size is <= 500k
                FileInfo fileInfo = new FileInfo(FilePathAndName);
                long fileSizeInBytes = fileInfo.Length;
                // XML files roll over at 500000 bytes. CSV files roll over by entry count further
                // down instead.
                if (IsSaveFormatXML && fileSizeInBytes >= 500000)
                {
                    CreateNewDataFile();
                    ObservableCollection<Measurement> tempData = new ObservableCollection<Measurement>();
                    SaveValuesToFile(tempData, FilePathAndName, IsSaveFormatXML); 
                }
            }
            // Assigned only on change, so the notification fires only when a different file
            // starts.
            if (CurrentFilePathName != FilePathAndName)
            {
                CurrentFilePathName = FilePathAndName;
            }

            if(IsSaveFormatXML)
            {
                try
                {
                    // The whole document is loaded and saved again for each measurement.
                    XDocument doc = XDocument.Load(FilePathAndName);
                    XElement data = new XElement("Measurement");

                    data.Add(new XElement("Time", measurement.TimeStamp));
                    data.Add(new XElement("Instant", measurement.CurrentValue.ToString()));
                    data.Add(new XElement("Maximum", measurement.MaxValue.ToString()));
                    data.Add(new XElement("Mean", measurement.MeanValue.ToString()));
                    data.Add(new XElement("Minimum", measurement.MinValue.ToString()));
                    data.Add(new XElement("Emissivity", measurement.Emissivity.ToString()));
                    data.Add(new XElement("WindowCorrection", measurement.WindowCorrection.ToString()));
                    data.Add(new XElement("BackgroundCorrection", measurement.BackgroundCorrection.ToString()));
                    data.Add(new XElement("InstrumentType", measurement.InstrumentType));
                    data.Add(new XElement("Units", measurement.Units.ToString()));
                    data.Add(new XElement("DataMode", measurement.DataMode.ToString()));

                    // XmlSerializer names the root of a Measurement collection
                    // "ArrayOfMeasurement". AddFirst keeps the file newest-first like the list.
                    // These element names must match what XmlSerializer writes for Measurement for
                    // DeSerializeMeasurements to read the entry back.
                    doc.Element("ArrayOfMeasurement").AddFirst(data);

                    doc.Save(FilePathAndName);
                }
                catch(Exception ex)
                {
                    // On any failure a new empty file is started, and this measurement is not
                    // written to it.
                    CreateNewDataFile();
                    ObservableCollection<Measurement> tempData = new ObservableCollection<Measurement>();
                    SaveValuesToFile(tempData, FilePathAndName, IsSaveFormatXML);
                }
            }
            else
            {
                // After 2000 buffered rows a new file starts.
                if(CsvFileDataCollection != null && CsvFileDataCollection.Count >= 2000)
                {
                    CreateNewDataFile();
                    CsvFileDataCollection.Clear();
                }
                FilePathAndName = FilePathAndName.Replace(".xml", ".csv");
                CsvFileDataCollection.Insert(0, measurement);
                // The whole buffer is rewritten each time, so a CSV file holds at most 2000 rows,
                // newest first.
                SerializeMeasurementsCSV(CsvFileDataCollection, FilePathAndName);
            }

        }

        /// <summary>
        /// Maps the selected mode to the units values are stored in. Instrument, and any unlisted
        /// mode, gives the device's units.
        /// </summary>
        private CyclopsDevice.TemperatureUnits GetCurrentUnits()
        {
            switch (LoggerSettings.selectedTempUnitsMode)
            {
                case TempUnitsMode.Celcius: 
                    {
                        return CyclopsDevice.TemperatureUnits.Celcius;
                    }
                case TempUnitsMode.Fahrenheit: 
                    {
                        return CyclopsDevice.TemperatureUnits.Fahrenheit;
                    }
                case TempUnitsMode.Kelvin: 
                    {
                        return CyclopsDevice.TemperatureUnits.Kelvin;
                    }
                case TempUnitsMode.Rankine: 
                    {
                        return CyclopsDevice.TemperatureUnits.Rankine;
                    }
                case TempUnitsMode.Instrument: 
                    {
                        return m_Cyclops.mCyclopsData.CyclopsTemperatureUnits;
                    }
                default: 
                    {
                        return m_Cyclops.mCyclopsData.CyclopsTemperatureUnits;
                    }
            }
        }

        /// <summary>
        /// Converts a raw value from the device's units into the selected mode's units. The same
        /// units, or Instrument mode, leave it unchanged. For example, a device in Celsius with
        /// Fahrenheit selected turns 100 into 212.
        /// </summary>
        private double ConvertTemperatureUnits(double reading)
        {
            switch (LoggerSettings.selectedTempUnitsMode)
            {
                case TempUnitsMode.Celcius:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Fahrenheit: reading = ConvertFtoC(reading); break;
                        case CyclopsDevice.TemperatureUnits.Kelvin: reading = ConvertKtoC(reading); break;
                        case CyclopsDevice.TemperatureUnits.Rankine: reading = ConvertRtoC(reading); break;
                    } break;
                case TempUnitsMode.Fahrenheit:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Celcius: reading = ConvertCtoF(reading); break;
                        case CyclopsDevice.TemperatureUnits.Kelvin: reading = ConvertKtoF(reading); break;
                        case CyclopsDevice.TemperatureUnits.Rankine: reading = ConvertRtoF(reading); break;
                    } break;
                case TempUnitsMode.Kelvin:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Celcius: reading = ConvertCtoK(reading); break;
                        case CyclopsDevice.TemperatureUnits.Fahrenheit: reading = ConvertFtoK(reading); break;
                        case CyclopsDevice.TemperatureUnits.Rankine: reading = ConvertRtoK(reading); break;
                    } break;
                case TempUnitsMode.Rankine:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Celcius: reading = ConvertCtoR(reading); break;
                        case CyclopsDevice.TemperatureUnits.Fahrenheit: reading = ConvertFtoR(reading); break;
                        case CyclopsDevice.TemperatureUnits.Kelvin: reading = ConvertKtoR(reading); break;
                    } break;
                case TempUnitsMode.Instrument:
                    break;
            }
            return reading;
        }
        /// <summary>
        /// The Measurement version of the conversion above. It changes the given instance's four
        /// values in place and returns that same instance.
        /// </summary>
        private Measurement ConvertTemperatureUnits(Measurement reading)
        {
            switch (LoggerSettings.selectedTempUnitsMode)
            {
                case TempUnitsMode.Celcius:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Fahrenheit: reading = ConvertMeasurementFtoC(reading); break;
                        case CyclopsDevice.TemperatureUnits.Kelvin: reading = ConvertMeasurementKtoC(reading); break;
                        case CyclopsDevice.TemperatureUnits.Rankine: reading = ConvertMeasurementRtoC(reading); break;
                    } break;
                case TempUnitsMode.Fahrenheit:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Celcius: reading = ConvertMeasurementCtoF(reading); break;
                        case CyclopsDevice.TemperatureUnits.Kelvin: reading = ConvertMeasurementKtoF(reading); break;
                        case CyclopsDevice.TemperatureUnits.Rankine: reading = ConvertMeasurementRtoF(reading); break;
                    } break;
                case TempUnitsMode.Kelvin:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Celcius: reading = ConvertMeasurementCtoK (reading); break;
                        case CyclopsDevice.TemperatureUnits.Fahrenheit: reading = ConvertMeasurementFtoK (reading); break;
                        case CyclopsDevice.TemperatureUnits.Rankine: reading = ConvertMeasurementRtoK (reading); break;
                    } break;
                case TempUnitsMode.Rankine:
                    switch (m_Cyclops.mCyclopsData.CyclopsTemperatureUnits)
                    {
                        case CyclopsDevice.TemperatureUnits.Celcius: reading = ConvertMeasurementCtoR (reading); break;
                        case CyclopsDevice.TemperatureUnits.Fahrenheit: reading = ConvertMeasurementFtoR (reading); break;
                        case CyclopsDevice.TemperatureUnits.Kelvin: reading = ConvertMeasurementKtoR (reading); break;
                    } break;
                case TempUnitsMode.Instrument:
                    break;
            }
            return reading;
        }
        #region Convert Measurement
        /// <summary>
        /// Each ConvertMeasurement helper converts CurrentValue, MinValue, MeanValue and MaxValue
        /// of the given instance in place and returns it; the Units field is left for the caller to
        /// set. The constants are float literals widened to double, such as 1.8f and 273.15f, so
        /// results carry small float rounding.
        /// </summary>
        private Measurement ConvertMeasurementKtoR(Measurement reading)
        {
            reading.CurrentValue = ConvertKtoR(reading.CurrentValue);
            reading.MinValue = ConvertKtoR(reading.MinValue);
            reading.MeanValue = ConvertKtoR(reading.MeanValue);
            reading.MaxValue = ConvertKtoR(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// Kelvin to Rankine is a pure scale: 300 K × 1.8 = 540 °R.
        /// </summary>
        private float ConvertKtoR(double val)
        {
            val *= 1.8f;
            return (float)val;
        }

        private Measurement ConvertMeasurementFtoR(Measurement reading)
        {
            reading.CurrentValue = ConvertFtoR(reading.CurrentValue);
            reading.MinValue = ConvertFtoR(reading.MinValue);
            reading.MeanValue = ConvertFtoR(reading.MeanValue);
            reading.MaxValue = ConvertFtoR(reading.MaxValue);
            return reading;
        }
        /// <summary>
        /// Both scales use Fahrenheit-sized degrees, so only the zero moves: 32 °F + 459.67 =
        /// 491.67 °R.
        /// </summary>
        private float ConvertFtoR(double val)
        {
            val += 459.67f;
            return (float)val;
        }
        
        private Measurement ConvertMeasurementCtoR(Measurement reading)
        {
            reading.CurrentValue = ConvertCtoR(reading.CurrentValue);
            reading.MinValue = ConvertCtoR(reading.MinValue);
            reading.MeanValue = ConvertCtoR(reading.MeanValue);
            reading.MaxValue = ConvertCtoR(reading.MaxValue);
            return reading;
        }
        
        /// <summary>
        /// Shift to Kelvin, then scale: (100 °C + 273.15) × 1.8 = 671.67 °R.
        /// </summary>
        private float ConvertCtoR(double val)
        {
            val += 273.15f;
            val *= 1.8f;
            return (float)val;
        }

        private Measurement ConvertMeasurementRtoK(Measurement reading)
        {
            reading.CurrentValue = ConvertRtoK(reading.CurrentValue);
            reading.MinValue = ConvertRtoK(reading.MinValue);
            reading.MeanValue = ConvertRtoK(reading.MeanValue);
            reading.MaxValue = ConvertRtoK(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// Multiplies by 5/9: 540 °R gives 300 K.
        /// </summary>
        private float ConvertRtoK(double val)
        {
            val *= 0.5555555555555556;
            
            return (float)val;
        }

        private Measurement ConvertMeasurementFtoK(Measurement reading)
        {
            reading.CurrentValue = ConvertFtoK(reading.CurrentValue);
            reading.MinValue = ConvertFtoK(reading.MinValue);
            reading.MeanValue = ConvertFtoK(reading.MeanValue);
            reading.MaxValue = ConvertFtoK(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// Goes through Rankine: (212 °F + 459.67) × 5/9 = 373.15 K.
        /// </summary>
        private float ConvertFtoK(double val)
        {
            val += 459.67f;
            val *= 0.5555555555555556;
            return (float)val;
        }

        private Measurement ConvertMeasurementCtoK(Measurement reading)
        {
            reading.CurrentValue = ConvertCtoK(reading.CurrentValue);
            reading.MinValue = ConvertCtoK(reading.MinValue);
            reading.MeanValue = ConvertCtoK(reading.MeanValue);
            reading.MaxValue = ConvertCtoK(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// 0 °C + 273.15 = 273.15 K.
        /// </summary>
        private float ConvertCtoK(double val)
        {
            val += 273.15f;
            return (float)val;
        }

        private Measurement ConvertMeasurementRtoF(Measurement reading)
        {
            reading.CurrentValue = ConvertRtoF(reading.CurrentValue);
            reading.MinValue = ConvertRtoF(reading.MinValue);
            reading.MeanValue = ConvertRtoF(reading.MeanValue);
            reading.MaxValue = ConvertRtoF(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// 491.67 °R − 459.67 = 32 °F.
        /// </summary>
        private float ConvertRtoF(double val)
        {
            val -= 459.67f;
            return (float)val;
        }

        private Measurement ConvertMeasurementKtoF(Measurement reading)
        {
            reading.CurrentValue = ConvertKtoF(reading.CurrentValue);
            reading.MinValue = ConvertKtoF(reading.MinValue);
            reading.MeanValue = ConvertKtoF(reading.MeanValue);
            reading.MaxValue = ConvertKtoF(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// 273.15 K × 1.8 − 459.67 gives about 32 °F.
        /// </summary>
        private float ConvertKtoF(double val)
        {
            val *= 1.8f;
            val -= 459.67f;
            return (float)val;
        }

        private Measurement ConvertMeasurementCtoF(Measurement reading)
        {
            reading.CurrentValue = ConvertCtoF(reading.CurrentValue);
            reading.MinValue = ConvertCtoF(reading.MinValue);
            reading.MeanValue = ConvertCtoF(reading.MeanValue);
            reading.MaxValue = ConvertCtoF(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// 100 °C × 1.8 + 32 = 212 °F.
        /// </summary>
        private float ConvertCtoF(double val)
        {
            val *= 1.8f;
            val += 32;
            return (float)val;
        }

        private Measurement ConvertMeasurementRtoC(Measurement reading)
        {
            reading.CurrentValue = ConvertRtoC(reading.CurrentValue);
            reading.MinValue = ConvertRtoC(reading.MinValue);
            reading.MeanValue = ConvertRtoC(reading.MeanValue);
            reading.MaxValue = ConvertRtoC(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// Subtracts the Rankine value of 0 °C, then scales: (671.67 − 491.67) × 5/9 = 100 °C.
        /// </summary>
        private float ConvertRtoC(double val)
        {
            val -= 491.67f;
            val *= 0.5555555555555556;
            return (float)val;
        }

        private Measurement ConvertMeasurementKtoC(Measurement reading)
        {
            reading.CurrentValue = ConvertKtoC(reading.CurrentValue);
            reading.MinValue = ConvertKtoC(reading.MinValue);
            reading.MeanValue = ConvertKtoC(reading.MeanValue);
            reading.MaxValue = ConvertKtoC(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// 373.15 K − 273.15 = 100 °C.
        /// </summary>
        private float ConvertKtoC(double val)
        {
            val -= 273.15f;
            return (float)val;
        }

        private Measurement ConvertMeasurementFtoC(Measurement reading)
        {
            reading.CurrentValue = ConvertFtoC(reading.CurrentValue);
            reading.MinValue = ConvertFtoC(reading.MinValue);
            reading.MeanValue = ConvertFtoC(reading.MeanValue);
            reading.MaxValue = ConvertFtoC(reading.MaxValue);
            return reading;
        }

        /// <summary>
        /// (212 °F − 32) / 1.8 = 100 °C.
        /// </summary>
        private float ConvertFtoC(double val)
        {
            val -= 32;
            val /= 1.8f;
            return (float)val;
        }

        #endregion

        /// <summary>
        /// Loads a saved XML or CSV file into MeasurementList for viewing and switches to File
        /// mode. It returns null only when the path does not exist; otherwise it returns the list,
        /// which is empty if the file could not be read.
        /// </summary>
        public ObservableCollection<Measurement> ReadValuesFromFile(string filePath)
        {
            if (!File.Exists(filePath))
            {
                return null;
            }
            if (m_DataFileSerializer == null)
                m_DataFileSerializer = new XmlSerializer(typeof(ObservableCollection<Measurement>));

            StreamReader file = null;
            try
            {
                // This reader is only held open and closed below; the data is read by
                // DeSerializeMeasurements through its own reader.
                file = new StreamReader(filePath);
            }
            catch (Exception e)
            {
            }
            if (MeasurementList == null) MeasurementList = new ObservableCollection<Measurement>();
            // File mode stops timed triggering while the loaded data is shown.
            SelectedLoggerMode = LoggerMode.File;
            // Resets the mean accumulator to zero; it is not rebuilt from the loaded entries.
            ClearData();
            try
            {
                MeasurementList.Clear();
                // XML or CSV is chosen by the path. The live values are not reloaded from the
                // file; only their change notifications are raised below.
                // A file that can't be read leaves the list empty.
                MeasurementList = DeSerializeMeasurements(filePath) ?? MeasurementList;
            }
            catch (Exception e)
            {
            }
            if (file != null)
                file.Close();

            if(MeasurementList != null)
            {
                // The new list instance has already been assigned here, so listeners see the
                // loaded data.
                if (ReadStoredDataEvent != null)
                {
                    ReadStoredDataEvent();
                }
                InvokePropertyChanged(new PropertyChangedEventArgs("CurrentValue"));
                InvokePropertyChanged(new PropertyChangedEventArgs("MinValue"));
                InvokePropertyChanged(new PropertyChangedEventArgs("MeanValue"));
                InvokePropertyChanged(new PropertyChangedEventArgs("MaxValue"));
            }
            return MeasurementList;
        }


        /// <summary>
        /// Empties the list and the mean accumulator. The live values keep their numbers; only
        /// their change notifications are raised.
        /// </summary>
        public void ClearData()
        {
            if (_measurementList != null)
            {
                _measurementList.Clear();
                mMeanSum = 0;
                mMeanSumCount = 0;
                InvokePropertyChanged(new PropertyChangedEventArgs("MeasurementList"));
                InvokePropertyChanged(new PropertyChangedEventArgs("CurrentValue"));
                InvokePropertyChanged(new PropertyChangedEventArgs("MinValue"));
                InvokePropertyChanged(new PropertyChangedEventArgs("MeanValue"));
                InvokePropertyChanged(new PropertyChangedEventArgs("MaxValue"));
            }
        }

        /// <summary>
        /// Running maximum: the larger of the new value and the newest entry's MaxValue. For
        /// example, a head max of 250 gives 260 for a reading of 260 and 250 for a reading of 240.
        /// With an empty list the reading itself is returned.
        /// </summary>
        private float CalculateMax(float val)
        {
            float max = val;
            if (_measurementList.Count > 0)
            {
                if (val > _measurementList.First().MaxValue)
                {
                    max = val;
                }
                else
                {
                    max = _measurementList.First().MaxValue;
                }
            }
            return max;
        }
        /// <summary>
        /// Adds the value to the accumulator even when the list is empty. For example, from 0/0 a
        /// first reading of 100 returns 100 (sum 100, count 1), and a second reading of 110 returns
        /// 210/2 = 105.
        /// </summary>
        private float CalculateMean(float val)
        {
            float mean = val;
            mMeanSum += val;
            mMeanSumCount++;
            if (_measurementList.Count > 0)
            {
                mean = (float)(mMeanSum / mMeanSumCount);
            }
            return mean;
        }
        /// <summary>
        /// Running minimum, built like CalculateMax but with the smaller value.
        /// </summary>
        private float CalculateMin(float val)
        {
            float min = val;
            if (_measurementList.Count > 0)
            {
                if (val < _measurementList.First().MinValue)
                {
                    min = val;
                }
                else
                {
                    min = _measurementList.First().MinValue;
                }
            }
            return min;
        }

        /// <summary>
        /// After a removal, the statistics of all remaining entries are rebuilt so none still
        /// reflects the deleted reading.
        /// </summary>
        internal void DeleteMeasurement(Measurement measurement)
        {
            _measurementList.Remove(measurement);
            RefreshMeasurementStats();
            InvokePropertyChanged(new PropertyChangedEventArgs("MeasurementList"));
            InvokePropertyChanged(new PropertyChangedEventArgs("CurrentValue"));
            InvokePropertyChanged(new PropertyChangedEventArgs("MinValue"));
            InvokePropertyChanged(new PropertyChangedEventArgs("MeanValue"));
            InvokePropertyChanged(new PropertyChangedEventArgs("MaxValue"));

        }

        /// <summary>
        /// Rebuilds Max, Min and Mean for every entry, walking from the oldest entry (the end of
        /// the list) toward the newest at index 0. Each entry gets the statistics of itself and the
        /// older entries. The walk starts from max -1 and min 99999. If every reading is at or below
        /// -1, MaxValue stays -1; if every reading is at or above 99999, MinValue stays 99999.
        /// mMeanSum becomes the total and mMeanSumCount the number of entries.
        /// </summary>
        private void RefreshMeasurementStats()
        {
            float min = 99999, max = -1, mean = 0;
            double sum = 0;
            int count = 0;
            foreach(Measurement v in _measurementList.Reverse())
            {
                if(v.CurrentValue > max)
                {
                    max = v.CurrentValue;
                }
                v.MaxValue = max;

                if(v.CurrentValue < min)
                {
                    min = v.CurrentValue;
                }
                v.MinValue = min;

                sum += v.CurrentValue;
                // The count+1 term makes this the mean so far including this entry. For current
                // values 10, 20 and 30 from oldest to newest, the means are 10, 15 and 20.
                v.MeanValue = (float)(sum / (count+1));
                count++;
            }
            // Leaves CalculateMean ready to continue from the rebuilt totals.
            mMeanSum = sum;
            mMeanSumCount = count;
        }

        /// <summary>
        /// The parameters hide the fields of the same names, so the ".xml" to ".csv" change below
        /// affects only the path used here, not the FilePathAndName property.
        /// </summary>
        private void SaveValuesToFile(ObservableCollection<Measurement> _measurementList, string FilePathAndName, bool IsXmlFormat)
        {
            if (IsXmlFormat)
                SerializeMeasurementsXML(_measurementList, FilePathAndName);
            else
            {
                FilePathAndName = FilePathAndName.Replace(".xml", ".csv");
                SerializeMeasurementsCSV(_measurementList, FilePathAndName);
            }
        }

        /// <summary>
        /// FileMode.Create replaces any existing file, so the file ends up holding exactly the
        /// given collection in its current order.
        /// </summary>
        private void SerializeMeasurementsCSV(ObservableCollection<Measurement> _measurementList, string FilePathAndName)
        {
            using (FileStream stream = new FileStream(FilePathAndName, FileMode.Create, FileAccess.Write))
            {
                CsvSerializer<Measurement> serializer = new CsvSerializer<Measurement>();
                serializer.Serialize(stream, _measurementList);
            }
        }

        /// <summary>
        /// Replaces the file with the serialized collection. Any exception is caught and ignored,
        /// so callers get no sign of failure.
        /// </summary>
        private void SerializeMeasurementsXML(ObservableCollection<Measurement> myMeasurements, string path)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(ObservableCollection<Measurement>));
            try
            {
                FileStream _writer;
                _writer = new FileStream(path, FileMode.Create, FileAccess.ReadWrite, FileShare.ReadWrite);
                serializer.Serialize(_writer, myMeasurements);
                _writer.Close();
            }
            catch (Exception e)
            {
            }
        }

        /// <summary>
        /// Reads the file in the format its path implies, adds the measurement at the end, and
        /// writes the file back as XML.
        /// </summary>
        public void AppendData(Measurement myData, string path)
        {
            ObservableCollection<Measurement> _measurementListFromFile = DeSerializeMeasurements(path);
            _measurementListFromFile.Add(myData);
            SerializeMeasurementsXML(_measurementListFromFile, path);
        }


        /// <summary>
        /// Any path containing ".xml" is read as XML; every other path is read as CSV. Any read or
        /// parse error returns null.
        /// </summary>
        private ObservableCollection<Measurement> DeSerializeMeasurements(string path)
        {
            ObservableCollection<Measurement> eventList;
            bool IsXmlFile = true;

            if (path.Contains(".xml"))
            {
                IsXmlFile = true;
            }
            else
            {
                IsXmlFile = false;
            }
            try
            {
                if (IsXmlFile)
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(ObservableCollection<Measurement>));
                    using (StreamReader _reader = new StreamReader(path))
                        eventList = (ObservableCollection<Measurement>)serializer.Deserialize(_reader);
                }
                else
                {
                    IList<Measurement> transactions = null;
                    using (FileStream stream = new FileStream(path, FileMode.Open, FileAccess.Read))
                    {
                        CsvSerializer<Measurement> serializer = new CsvSerializer<Measurement>();
                        transactions = serializer.Deserialize(stream);
                    }
                    eventList = new ObservableCollection<Measurement>(transactions);
                }
                return eventList;
            }
            catch (Exception e)
            {
                return null;
            }
        }

        /// <summary>
        /// Builds a small XML fragment by string concatenation. The value text uses the current
        /// culture's number format.
        /// </summary>
        string ConvertMeasurementToXmlString(Measurement value)
        {
            return "<Measurement>" +
                        "<DateTime>" + value.TimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff") + "</DateTime>" +
                        "<InstantValue>" + value.CurrentValue.ToString() + "</InstantValue>" +
                    "</Measurement>";
        }
        /// <summary>
        /// Returns a stream rewound to position 0 so it can be read at once; the caller owns and
        /// disposes it.
        /// </summary>
        private MemoryStream ConvertToXMLStream(object oObject)
        {
            XmlDocument xmlDocument = new XmlDocument();
            XmlSerializer xmlSerializer = new XmlSerializer(oObject.GetType());
            MemoryStream xmlStream = new MemoryStream();
            xmlSerializer.Serialize(xmlStream, oObject);
            xmlStream.Position = 0;
            return xmlStream;
        }

        /// <summary>
        /// Serializes, parses the result back into an XmlDocument, and returns its InnerXml, which
        /// is the markup without the encoding bytes of the stream.
        /// </summary>
        private string ConvertToXMLString(object oObject)
        {
            XmlDocument xmlDocument = new XmlDocument();
            XmlSerializer xmlSerializer = new XmlSerializer(oObject.GetType());
            using (MemoryStream xmlStream = new MemoryStream())
            {
                xmlSerializer.Serialize(xmlStream, oObject);
                xmlStream.Position = 0;
                xmlDocument.Load(xmlStream);
                return xmlDocument.InnerXml;
            }
        }

        /// <summary>
        /// Writes through the shared serializer and m_DatafileStream; errors are shown in a message
        /// box.
        /// </summary>
        private void SerializeToXML(ObservableCollection<Measurement> Values)
        {
            try
            {
                m_DataFileSerializer.Serialize(m_DatafileStream, Values);
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }
        }

        /// <summary>
        /// Adds the extension for the current format when the path has none. For example, "run1"
        /// becomes "run1.xml" in XML mode. The test only looks for the text, so "run1.csv" in XML
        /// mode becomes "run1.csv.xml".
        /// </summary>
        public void SaveCurrentDataToFile(string path)
        {
            if (IsSaveFormatXML && path.LastIndexOf(".xml") <= 0)
                path += ".xml";
            if(!IsSaveFormatXML && path.LastIndexOf(".csv") <= 0)
                path += ".csv";
            // Setting FilePathAndName makes later auto-saves continue into the file chosen here.
            FilePathAndName = path;

            SaveValuesToFile(_measurementList, FilePathAndName, IsSaveFormatXML);
            // CSV auto-save rewrites the file from this collection, so it takes what was saved.
            CsvFileDataCollection = new ObservableCollection<Measurement>(_measurementList);
        }

        /// <summary>
        /// Saves the whole list to a new timestamped file, which then becomes the auto-save target.
        /// </summary>
        public void SaveCurrentDataToFile()
        {
            CreateNewDataFile();
            SaveValuesToFile(_measurementList, FilePathAndName, IsSaveFormatXML);
            CsvFileDataCollection = new ObservableCollection<Measurement>(_measurementList);
        }

        /// <summary>
        /// Does nothing when the license is expired. The format, and the new file's extension, come
        /// from the argument instead of IsSaveFormatXML.
        /// </summary>
        internal void SaveCurrentDataToFile(bool IsXmlFormat)
        {
            if (!IsLicenseExpired)
            {
                CreateNewDataFile();
                SaveValuesToFile(_measurementList, IsXmlFormat ? FilePathAndName.Replace(".csv", ".xml") : FilePathAndName, IsXmlFormat);
                // A CSV save fills the auto-save file, so CSV auto-save goes on from what was saved.
                if (!IsXmlFormat)
                    CsvFileDataCollection = new ObservableCollection<Measurement>(_measurementList);
            }
        }

        /// <summary>
        /// The settings path comes from the default Settings object, before the loaded one replaces
        /// it. Any read failure, such as a missing file on first run, writes the current settings
        /// out instead.
        /// </summary>
        public void ReadSettingsFromFile()
        {
            string filepath = LoggerSettings.SettingsFilePath;
            string filename = "Settings.xml";

            XmlSerializer read = new XmlSerializer(typeof(Settings));
            try
            {
                using (StreamReader reader = new StreamReader(Path.Combine(filepath, filename)))
                {
                    LoggerSettings = (Settings)read.Deserialize(reader);
                    // The loaded mode and language go through their setters to apply their side
                    // effects: list conversion, the units label and the localizer language.
                    SelectedTempUnitsMode = LoggerSettings.selectedTempUnitsMode;
                    SelectedLanguage = LoggerSettings.SelectedLanguage;
                    reader.Close();
                }
            }
            catch (Exception e)
            {
                SaveSettingsToFile();
            }

            // Runs whether or not the settings loaded, using whichever RouteFilePath is now in
            // effect.
            ReadRoutesFromFile(LoggerSettings.RouteFilePath);
        }
        /// <summary>
        /// Overwrites Settings.xml, creating the folder if needed. Errors are shown in a message
        /// box instead of being thrown.
        /// </summary>
        public void SaveSettingsToFile()
        {
            string filepath = LoggerSettings.SettingsFilePath;
            string filename = "Settings.xml";
            XmlSerializer write = new XmlSerializer(typeof(Settings));
            try
            {
                if (!Directory.Exists(filepath))
                    Directory.CreateDirectory(filepath);

                using (StreamWriter writer = new StreamWriter(Path.Combine(filepath, filename), false))
                {
                    write.Serialize(writer, LoggerSettings);
                    writer.Close();
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }
        }

        #region Implement INotifyPropertyChanged interface
        public event PropertyChangedEventHandler PropertyChanged;

        public void InvokePropertyChanged(PropertyChangedEventArgs e)
        {
            // Copying the handler first means a subscriber removed between the null check and the
            // call cannot cause a null invocation.
            PropertyChangedEventHandler propertyChanged = PropertyChanged;
            if (propertyChanged != null)
            {
                propertyChanged(this, e);
            }
        }
        #endregion


        internal void ClearDeviceList()
        {
            _deviceList.Clear();
            InvokePropertyChanged(new PropertyChangedEventArgs("DeviceList"));
        }
        /// <summary>
        /// Erases memory spaces 0 through 9, ten calls in all.
        /// </summary>
        internal void ClearCyclopsData()
        {
            for (int i = 0; i < 10; i++ )
            {
                m_Cyclops.ClearCyclopsMemory(i);
            }
        }
        /// <summary>
        /// Only sends the request. The memory handler above processes stored data when the device
        /// raises MemoryDownloadCompleted.
        /// </summary>
        internal void DownloadCyclopsStoredData()
        {
            m_Cyclops.ReadCyclopsMemory();
        }

        internal void DownloadCyclopsRoute(int route)
        {
            m_Cyclops.GetCyclopsRouteData(route);
        }
        /// <summary>
        /// Each selected route, in order 1 to 9, is requested and, if deleteAfter is set, its
        /// memory space is cleared straight after the request.
        /// </summary>
        internal void DownloadCyclopsRoutes(bool route1, bool route2, bool route3, bool route4, bool route5, bool route6, bool route7, bool route8, bool route9, bool deleteAfter)
        {
            if (route1)
            {
                DownloadCyclopsRoute(1);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(1);
            }
            if (route2)
            {
                DownloadCyclopsRoute(2);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(2);
            }
            if (route3)
            {
                DownloadCyclopsRoute(3);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(3);
            }
            if (route4)
            {
                DownloadCyclopsRoute(4);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(4);
            }
            if (route5)
            {
                DownloadCyclopsRoute(5);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(5);
            }
            if (route6)
            {
                DownloadCyclopsRoute(6);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(6);
            }
            if (route7)
            {
                DownloadCyclopsRoute(7);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(7);
            }
            if (route8)
            {
                DownloadCyclopsRoute(8);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(8);
            }
            if (route9)
            {
                DownloadCyclopsRoute(9);
                if (deleteAfter) m_Cyclops.ClearCyclopsMemory(9);
            }
        }

        /// <summary>
        /// Requests stored data and all nine routes, and erases nothing.
        /// </summary>
        internal void DownloadAllCyclopsData()
        {
            DownloadCyclopsStoredData();
            DownloadCyclopsRoutes(true, true, true, true, true, true, true, true, true, false);
        }

        internal void SaveRoutesToFile()
        {
            SaveRoutesToFile(LoggerSettings.RouteFilePath);
        }
        /// <summary>
        /// A new path is remembered in settings, and the settings file is saved at once so the
        /// choice persists.
        /// </summary>
        internal void SaveRoutesToFile(string path)
        {
            if (LoggerSettings.RouteFilePath != path)
            {
                LoggerSettings.RouteFilePath = path;
                SaveSettingsToFile();
            }
            XmlSerializer write = new XmlSerializer(typeof(ObservableCollection<Route>));
            try
            {
                string direc = Path.GetDirectoryName(path);
                string file = Path.GetFileName(path);
                // A path with no usable file name, such as one ending in a folder separator, saves
                // to "CyclopsRoutes.xml" in that folder.
                if(file.Length < 2)
                { 
                    file = "CyclopsRoutes.xml";
                }
                if (direc.Length > 0 && !Directory.Exists(direc))
                    Directory.CreateDirectory(direc);

                using (StreamWriter writer = new StreamWriter(Path.Combine(direc, file), false))
                {
                    write.Serialize(writer, RouteList);
                    writer.Close();
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message);
            }
        }

        /// <summary>
        /// Records the path before reading, so a failed read still leaves this path in settings.
        /// </summary>
        internal void ReadRoutesFromFile(string path)
        {
            XmlSerializer read = new XmlSerializer(typeof(ObservableCollection<Route>));
            try
            {
                LoggerSettings.RouteFilePath = path;
                using (StreamReader reader = new StreamReader(LoggerSettings.RouteFilePath))
                {
                    RouteList = (ObservableCollection<Route>)read.Deserialize(reader);
                    reader.Close();
                }
            }
            catch (Exception e)
            {
                // If the file is missing or unreadable, the current RouteList is written there,
                // giving a file that later loads can read. The path is unchanged, so settings are
                // not saved again.
                SaveRoutesToFile(LoggerSettings.RouteFilePath);
            }
        }


        /// <summary>
        /// When on, AddValue passes each stored measurement to AutoSaveDataToFile.
        /// </summary>
        public bool IsAutoSaveEnabled
        {
            get { return LoggerSettings.IsAutoSaveEnabled; }
            set
            {
                LoggerSettings.IsAutoSaveEnabled = value; 
                InvokePropertyChanged(new PropertyChangedEventArgs("IsAutoSaveEnabled"));
            }
        }
        public bool IsBackgroundEnabled
        {
            get { return LoggerSettings.IsBackgroundEnabled; }
            set
            {
                LoggerSettings.IsBackgroundEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("IsBackgroundEnabled"));
            }
        }

        public float BackgroundEmissivity
        {
            get { return LoggerSettings.BackgroundEmissivity; }
            set
            {
                LoggerSettings.BackgroundEmissivity = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("BackgroundEmissivity"));
            }
        }

        public float BackgroundWindow
        {
            get { return LoggerSettings.BackgroundWindow; }
            set
            {
                LoggerSettings.BackgroundWindow = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("BackgroundWindow"));
            }
        }


        /// <summary>
        /// Only a changed value is processed. In a version starting with "L", 'X' is read as the
        /// decimal point whatever the PC's culture, as the device layer reads it. "L1X2" gives 1.2,
        /// above 1, so 9 routes are enabled. "L1X0" gives 1.0 and leaves the flag as it was. Any
        /// version not starting with "L" disables it.
        /// </summary>
        public string CyclopsFirmwareVersion
        {
            get { return mCyclopsFirmwareVersion; }
            set 
            {
                if (mCyclopsFirmwareVersion != value)
                {
                    mCyclopsFirmwareVersion = value;

                    string ver = mCyclopsFirmwareVersion;
                    if (ver.StartsWith("L"))
                    {
                        float versionNumber = 0;
                        ver = ver.Replace('X', '.');
                        if (float.TryParse(ver.Substring(1), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out versionNumber))
                        {
                            if (versionNumber > 1f)
                            {
                                CyclopsSupports9Routes = true;
                            }

                        }
                    }
                    else
                    {
                        CyclopsSupports9Routes = false;
                    }

                    InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsFirmwareVersion"));
                }

            }
        }

        public string CyclopsCalibrationDate
        {
            get { return mCyclopsCalibrationDate; }
            set 
            {
                mCyclopsCalibrationDate = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsCalibrationDate"));
            }
        }

        public bool CyclopsIsConnected
        {
            get { return mCyclopsIsConnected; }
            set
            {
                mCyclopsIsConnected = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsIsConnected"));
                // On disconnect the type label and the four live values are reset. Setting
                // CyclopsEmissivity to 0 is ignored by its setter, so the emissivity keeps its
                // last value.
                if (!mCyclopsIsConnected)
                {
                    CyclopsType = "Disconnected";
                    CurrentValue = 0;
                    MaxValue = 0;
                    MeanValue = 0;
                    MinValue = 0;
                    CyclopsEmissivity = 0;
                }
            }
        }

        public float CyclopsEmissivity
        {
            get { return mCyclopsEmissivity; }
            set
            {
                // Zero, negative and unchanged values are ignored and raise no notification.
                if (mCyclopsEmissivity != value && value > 0)
                {
                    mCyclopsEmissivity = value;
                    InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsEmissivity"));
                }
            }
        }

        public bool CyclopsIsWindowCompEnabled
        {
            get { return mCyclopsIsWindowCompEnabled; }
            set 
            {
                mCyclopsIsWindowCompEnabled = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsIsWindowCompEnabled"));
            }
        }

        public float CyclopsWindowCompensation
        {
            get { return mCyclopsWindowCompensation; }
            set 
            { 
                mCyclopsWindowCompensation = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsWindowCompensation"));
            }
        }

        public string CyclopsRouteID1
        {
            get { return mCyclopsRouteID1; }
            set 
            {
                mCyclopsRouteID1 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID1")); 
            }
        }

        public string CyclopsRouteID2
        {
            get { return mCyclopsRouteID2; }
            set
            {
                mCyclopsRouteID2 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID2"));
            }
        }

        public string CyclopsRouteID3
        {
            get { return mCyclopsRouteID3; }
            set
            {
                mCyclopsRouteID3 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID3"));
            }
        }

        public string CyclopsRouteID4
        {
            get { return mCyclopsRouteID4; }
            set
            {
                mCyclopsRouteID4 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID4"));
            }
        }
        public string CyclopsRouteID5
        {
            get { return mCyclopsRouteID5; }
            set
            {
                mCyclopsRouteID5 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID5"));
            }
        }

        public string CyclopsRouteID6
        {
            get { return mCyclopsRouteID6; }
            set
            {
                mCyclopsRouteID6 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID6"));
            }
        }

        public string CyclopsRouteID7
        {
            get { return mCyclopsRouteID7; }
            set
            {
                mCyclopsRouteID7 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID7"));
            }
        }

        public string CyclopsRouteID8
        {
            get { return mCyclopsRouteID8; }
            set
            {
                mCyclopsRouteID8 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID8"));
            }
        }

        public string CyclopsRouteID9
        {
            get { return mCyclopsRouteID9; }
            set
            {
                mCyclopsRouteID9 = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteID9"));
            }
        }

        public bool IsMeltmasterMode
        {
            get { return mIsMeltmasterMode; }
            set
            {
                mIsMeltmasterMode = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("IsMeltmasterMode"));
            }
        }

        public bool CyclopsIsLType
        {
            get { return mCyclopsIsLType; }
            set
            {
                mCyclopsIsLType = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsIsLType"));
            }
        }

        /// <summary>
        /// Opens the file from the last memory download for viewing; nothing happens if there was
        /// none.
        /// </summary>
        internal void LoadDownloadedData()
        {
            if(DownloadFileName != null && DownloadFileName.Length > 0)
            {
                ReadValuesFromFile(DownloadFileName);
            }
        }

        public string CurrentFilePathName
        {
            get { return mCurrentFilePathName; }
            set
            {
                mCurrentFilePathName = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CurrentFilePathName"));
            }
        }

        /// <summary>
        /// The newest entry, because the list is kept newest-first, or null when the list is empty.
        /// </summary>
        public Measurement CurrentMeasurement
        {
            get
            {
                if (_measurementList.Count > 0)
                    return _measurementList.First();
                else
                    return null;
            }
        
        }

        public bool CyclopsIsMeltmaster
        {
            get { return mCyclopsIsMeltmaster; }
            set
            {
                mCyclopsIsMeltmaster = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsIsMeltmaster"));
            }
        }

        /// <summary>
        /// Chooses the extension for new file names and the format of auto-saves. Changing it makes
        /// the next auto-save start a new file.
        /// </summary>
        public bool IsSaveFormatXML
        {
            get { return LoggerSettings.IsSaveFormatXml; }
            set
            {
                LoggerSettings.IsSaveFormatXml = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("IsSaveFormatXML"));
            }
        }

        public bool CyclopsIsOutOfRange
        {
            get { return mCyclopsIsOutOfRange; }
            set
            {
                mCyclopsIsOutOfRange = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsIsOutOfRange"));
            }
        }
        public int CyclopsProgressCount
        {
            get { return mCyclopsProgressCount; }
            set
            {
                mCyclopsProgressCount = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsProgressCount"));
            }
        }

        /// <summary>
        /// Disconnects the current device and starts over with a fresh CyclopsDevice, hooking the
        /// same three events. The device list is emptied and the mode returns to Live.
        /// The old device is disposed; MainWindow disposes the current one on closing.
        /// </summary>
        internal void InitialiseNewSearch()
        {
            if(m_Cyclops != null)
            { m_Cyclops.Disconnect(); m_Cyclops.Dispose(); }
            m_Cyclops = new CyclopsDevice(false);
            m_Cyclops.ConfigChangedEvent += new CyclopsDevice.ConfigChangedDelegate(m_Cyclops_ConfigChangedEvent);
            m_Cyclops.mCyclopsData.PropertyChanged += new PropertyChangedEventHandler(mCyclopsData_PropertyChanged);
            m_Cyclops.MemoryDownloadCompleted += new MemoryDownloadCompletedHandler(m_Cyclops_MemoryDownloadCompleted);
            ClearDeviceList();
            SelectedLoggerMode = LoggerMode.Live;
        }

        public string SelectedLanguage
        {
            get { return LoggerSettings.SelectedLanguage; }
            set
            {
                LoggerSettings.SelectedLanguage = value;
                // The localizer switches the interface strings each time the language is set,
                // including during settings load.
                m_EZLocalize.ChangeLanguage(LoggerSettings.SelectedLanguage);
                InvokePropertyChanged(new PropertyChangedEventArgs("SelectedLanguage"));
            }
        }

        /// <summary>
        /// Checked only by SaveCurrentDataToFile(bool); when it is true, that save does nothing.
        /// </summary>
        public bool IsLicenseExpired { get; set; }

        public bool CyclopsSupports9Routes
        {
            get { return mCyclopsSupports9Routes; }
            set
            {
                mCyclopsSupports9Routes = value;
                InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsSupports9Routes"));
            }
        }

        /// <summary>
        /// The values go through the view model setters first. An emissivity of 0 or below is
        /// ignored there, so the device then receives the previous emissivity along with the new
        /// window settings.
        /// </summary>
        internal void SetEmissivityWindowParams(double Emissivity, double WindowCompensation, bool winCompEnabled)
        {
            CyclopsEmissivity = (float)Emissivity;
            CyclopsWindowCompensation = (float)WindowCompensation;
            CyclopsIsWindowCompEnabled = winCompEnabled;

            if (m_Cyclops != null)
            {
                m_Cyclops.SetCyclopsEmissivityWindow(CyclopsEmissivity, CyclopsWindowCompensation, CyclopsIsWindowCompEnabled);
            }
        }
    }
}
