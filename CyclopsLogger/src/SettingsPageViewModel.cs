/// <summary>
/// ViewModel for the settings. 
/// </summary>
using System;
using System.ComponentModel;
using System.Windows;
using System.Runtime.ExceptionServices;
using System.Security;
using CyclopsLogger.Properties;

namespace CyclopsLogger
{
    /// <summary>
    /// Holds the settings values in private fields and exposes each one through a property whose
    /// setter stores the value and then calls InvokePropertyChanged with the property's own name,
    /// so controls bound to it refresh. No setter compares old and new values, so assigning an
    /// unchanged value still raises PropertyChanged.
    /// </summary>
    class SettingsPageViewModel : INotifyPropertyChanged
    {
        /// <summary>
        /// Gets or sets whether timed mode is enabled.
        /// </summary>
        private bool mIsTimedModeEnabled;
        private bool mIsAutoSaveEnabled;
        /// <summary>
        /// Defaults to 0 and is never clamped or checked by the TimedModeInterval setter.
        /// </summary>
        private int mTimedModeInterval;
        private bool mSaveXmlFormat;
        private bool mSaveCsvFormat;
        /// <summary>
        /// Emissivity and WindowFactor start at 0.0f, and their setters accept any float without a
        /// range check.
        /// </summary>
        private float mEmissivity;
        private float mWindowFactor;
        private bool mIsWindowFactorEnabled;
        /// <summary>
        /// Starts as String.Empty so FileLocation returns a non-null string until a caller assigns
        /// one; the setter stores null as given.
        /// </summary>
        private String mFileLocation = String.Empty;
        /// <summary>
        /// Defaults to true, unlike the other boolean settings here, which start false.
        /// </summary>
        private bool mIsTriggerPressedDataSaved = true;
        /// <summary>
        /// Celsius is the only unit flag that starts true, which matches selectedTempUnitsMode
        /// starting at TempUnitsMode.Celcius.
        /// </summary>
        private bool m_TemperatureUnitsC = true;
        private bool m_TemperatureUnitsF;
        private bool m_TemperatureUnitsK;
        private bool m_TemperatureUnitsR;
        private bool m_TemperatureUnitsI;
        /// <summary>
        /// Kept separately from the five unit flags; none of the setters here updates one from the
        /// other.
        /// </summary>
        private TempUnitsMode selectedTempUnitsMode = TempUnitsMode.Celcius;

        /// <summary>
        /// Gets or sets emissivity.
        /// </summary>
        public float Emissivity
        {
            get
            {
                return this.mEmissivity;
            }

            set
            {
                this.mEmissivity = value;
                // The string must match the property name exactly, because a binding listening for
                // "Emissivity" ignores notifications that carry any other name.
                this.InvokePropertyChanged(new PropertyChangedEventArgs("Emissivity"));
            }
        }

        /// <summary>
        /// Gets or sets window factor.
        /// </summary>
        public float WindowFactor
        {
            get
            {
                return this.mWindowFactor;
            }

            set
            {
                this.mWindowFactor = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("WindowFactor"));
            }
        }

        /// <summary>
        /// Gets or sets whether window factor is enabled.
        /// </summary>
        public bool IsWindowFactorEnabled
        {
            get
            {
                return this.mIsWindowFactorEnabled;
            }

            set
            {
                this.mIsWindowFactorEnabled = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("IsWindowFactorEnabled"));
            }
        }

        public String FileLocation
        {
            get
            {
                return this.mFileLocation;
            }

            set
            {
                this.mFileLocation = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("FileLocation"));
            }
        }

        /// <summary>
        /// Setting this flag does not clear the other four unit flags, so several can be true at
        /// once unless the view makes them exclusive.
        /// </summary>
        public bool TemperatureUnitsC
        {
            get
            {
                return this.m_TemperatureUnitsC;
            }

            set
            {
                this.m_TemperatureUnitsC = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("TemperatureUnitsC"));
            }
        }

        public bool TemperatureUnitsF
        {
            get
            {
                return this.m_TemperatureUnitsF;
            }

            set
            {
                this.m_TemperatureUnitsF = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("TemperatureUnitsF"));
            }
        }

        public bool TemperatureUnitsK
        {
            get
            {
                return this.m_TemperatureUnitsK;
            }

            set
            {
                this.m_TemperatureUnitsK = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("TemperatureUnitsK"));
            }
        }

        public bool TemperatureUnitsR
        {
            get
            {
                return this.m_TemperatureUnitsR;
            }

            set
            {
                this.m_TemperatureUnitsR = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("TemperatureUnitsR"));
            }
        }

        public bool TemperatureUnitsI
        {
            get
            {
                return this.m_TemperatureUnitsI;
            }

            set
            {
                this.m_TemperatureUnitsI = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("TemperatureUnitsI"));
            }
        }

        /// <summary>
        /// Changing this mode does not set or clear any of the TemperatureUnits flags.
        /// </summary>
        public TempUnitsMode SelectedTempUnitsMode
        {
            get
            {
                return this.selectedTempUnitsMode;
            }

            set
            {
                this.selectedTempUnitsMode = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("SelectedTempUnitsMode"));
            }
        }

        /// <summary>
        /// Stores the flag only; no timer is started or stopped here, and TimedModeInterval is read
        /// independently of it.
        /// </summary>
        public bool IsTimedModeEnabled
        {
            get
            {
                return this.mIsTimedModeEnabled;
            }

            set
            {
                this.mIsTimedModeEnabled = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("IsTimedModeEnabled"));
            }
        }

        public bool IsAutoSaveEnabled
        {
            get
            {
                return this.mIsAutoSaveEnabled;
            }

            set
            {
                this.mIsAutoSaveEnabled = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("IsAutoSaveEnabled"));
            }
        }

        public int TimedModeInterval
        {
            get
            {
                return this.mTimedModeInterval;
            }

            set
            {
                this.mTimedModeInterval = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("TimedModeInterval"));
            }
        }

        /// <summary>
        /// Public, so code outside the setters can raise a notification for any name, for example
        /// to refresh a binding after changing a field directly.
        /// </summary>
        public void InvokePropertyChanged(PropertyChangedEventArgs e)
        {
            // Copying the delegate into a local means that if the last subscriber detaches between
            // the null check and the call, the call still uses the copied list instead of hitting
            // null.
            PropertyChangedEventHandler handler = this.PropertyChanged;
            // With no subscribers the event is null and nothing is raised, so properties can be
            // set before any view has attached.
            if (handler != null) 
            {
                handler(this, e);
            }
        }

        /// <summary>
        /// SaveXmlFormat and SaveCsvFormat are independent flags, so both, either or neither can be
        /// true at the same time.
        /// </summary>
        public bool SaveXmlFormat
        {
            get
            {
                return this.mSaveXmlFormat;
            }

            set
            {
                this.mSaveXmlFormat = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("SaveXmlFormat"));
            }
        }

        public bool SaveCsvFormat
        {
            get
            {
                return this.mSaveCsvFormat;
            }

            set
            {
                this.mSaveCsvFormat = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("SaveCsvFormat"));
            }
        }

        /// <summary>
        /// Setting this raises "IsTriggerPressedDataSaved", which is the name a binding on this
        /// property has to watch.
        /// </summary>
        public bool IsTriggerPressedDataSaved
        {
            get
            {
                return this.mIsTriggerPressedDataSaved;
            }

            set
            {
                this.mIsTriggerPressedDataSaved = value;
                this.InvokePropertyChanged(new PropertyChangedEventArgs("IsTriggerPressedDataSaved"));
            }
        }


        
        /// <summary>
        /// Event that gets invoked whenever there's a change in the propertyvalue.
        /// </summary>
       public event PropertyChangedEventHandler PropertyChanged;
    }
}
