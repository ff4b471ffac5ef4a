/*
 * Decides whether the application may run by checking a stored license code against this machine's
 * code and, failing that, by tracking a machine-wide trial of 30 days and 100 run hours.
 * LoadAndValidateLicenseInfomation and ValidateLicenseInformation check the key through
 * classLicense, and only a currently valid key that does not expire yields Valid. Any other key
 * goes to CheckIfLicenseIsInTrial. It makes sure the shared usage file holds a record for
 * ApplicationName, reloads that file, and then tests the expired flag, the elapsed days and the
 * run hours in that order. While the trial holds, an hourly timer adds one hour to the record and
 * writes the file back. All usage checks find their record by ApplicationName, so it must be set
 * before they run.
 */
using System;

using PG.SerialKeyMaker.Utility.API;
using System.Timers;
using DalneTec.SST.Common;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace CyclopsLogger
{
    /// <summary>
    /// Result of a license check: Valid for a permanent key, InTrial while the trial limits hold,
    /// Expired once they are used up, and Error when no configuration could be loaded.
    /// </summary>
    public enum LicenseState
    {
        Valid,
        InTrial,
        Expired,
        Error
    }

    public class LicenseValidator
    {
        private const string _licensePrivateKey = "YOUR_LICENSE_PRIVATE_KEY";
        /// <summary>
        /// Trial length in days, counted from the FirstUsageDate stored in the usage record.
        /// </summary>
        private const int TotalTrialDays = 30;
        /// <summary>
        /// Trial length in run hours, counted by the hourly timer in the usage record's
        /// NoOfHoursRun.
        /// </summary>
        private const int TotalTrialHours = 100;

        /// <summary>
        /// Folder for the usage file, under the common application data folder shared by every
        /// user; CreateFileEntryIfRunningForFirstTime creates it if it is missing.
        /// </summary>
        private readonly string _keyDirectoryPath =  Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Windows\";
        /// <summary>
        /// Usage file that holds one record per application name; it is shared by every application
        /// using this class on the machine.
        /// </summary>
        private readonly string _keyFilePath =  Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Windows\appdata.xml";

        /// <summary>
        /// Key validator built with the private key; it also supplies this machine's code, which
        /// every key check is bound to.
        /// </summary>
        private classLicense serialKeyMakerApi = new classLicense(_licensePrivateKey, null);
        private LicenseConfiguration _licenseConfig = null;
        /// <summary>
        /// Usage records in memory; they are loaded from or created for _keyFilePath, and the timer
        /// changes and saves them.
        /// </summary>
        private ApplicationUsageConfiguration _applicationUsageConfig = null;

        /// <summary>
        /// Hourly timer that is live only while a trial check has passed; it is null before the
        /// first start and after a stop.
        /// </summary>
        private Timer _trialCountDownTimer = null;
        private string _applicationName = null;

        /// <summary>
        /// Updated by CheckIfDaysNotExpired; it keeps the full 30 until a trial check runs.
        /// </summary>
        private int _remainingTrialDays = TotalTrialDays;
        public int RemainingTrialDays
        {
            get
            {
                return _remainingTrialDays;
            }
            set
            {
                _remainingTrialDays = value;
            }
        }

        /// <summary>
        /// Updated by CheckIfHoursNotExpired; it keeps the full 100 until a trial check runs.
        /// </summary>
        private int _remainingTrialHours = TotalTrialHours;
        public int RemainingTrialHours
        {
            get
            {
                return _remainingTrialHours;
            }
            set
            {
                _remainingTrialHours = value;
            }
        }

       
        public string ApplicationName
        {
            get
            {
                return _applicationName;
            }

            set
            {
                _applicationName = value;
            }
        }

        /// <summary>
        /// Reads return an empty string, and writes are dropped, until a license configuration has
        /// been loaded or passed in.
        /// </summary>
        public string FirstName
        {
            get
            {
                if (_licenseConfig == null)
                {
                    return "";
                }
                else
                {
                    return _licenseConfig.FirstName;
                }
            }
            set
            {
                if (_licenseConfig != null)
                {
                    _licenseConfig.FirstName = value;
                }
            }
        }

        public string LastName
        {
            get
            {
                if (_licenseConfig == null)
                {
                    return "";
                }
                else
                {
                    return _licenseConfig.LastName;
                }
            }
            set
            {
                if (_licenseConfig != null)
                {
                    _licenseConfig.LastName = value;
                }
            }
        }
        
        public int MachineCode
        {
            get
            {
                return serialKeyMakerApi.LocalMachineCode;
            }
        }
        
        /// <summary>
        /// Full check from disk: it creates a default configuration file if none exists, loads it,
        /// then checks its key. A valid key that can expire is not treated as Valid; it falls to
        /// the trial check.
        /// </summary>
        public LicenseState LoadAndValidateLicenseInfomation(string applicationName, string applicationLicenseConfigurationPath)
        {
            // Set first, because the trial checks pick the usage record whose ApplicationName
            // matches this value.
            ApplicationName = applicationName;

            CheckIfLicenseFileExists(applicationName, applicationLicenseConfigurationPath);

            // File.Exists is tested again because creating the file can fail, and an empty name
            // would leave nothing to match a usage record against.
            if (File.Exists(applicationLicenseConfigurationPath) && (!string.IsNullOrEmpty(applicationName)))
            {
                _licenseConfig = LicenseConfiguration.LoadFromFile(applicationLicenseConfigurationPath);

                if (_licenseConfig != null)
                {
                    PG.SerialKeyMaker.Utility.API.ValidatedKey vk = serialKeyMakerApi.ValidateKey(_licenseConfig.LicenseCode, serialKeyMakerApi.LocalMachineCode);

                    // Both conditions must hold: a currently valid key that has an expiry still
                    // goes through the trial limits.
                    if (vk.IsCurrentlyValid && !vk.Expires)
                    {
                        //License is permanent and valid
                        return LicenseState.Valid;
                    }
                    else
                    {
                        //License is not permanent
                        if (CheckIfLicenseIsInTrial())
                        {
                            //Is in trial
                            return LicenseState.InTrial;
                        }
                        else
                        {
                            return LicenseState.Expired;
                        }
                    }                                                                                                                          
                }
                
            }

            //Configuration file does not exist, or the application name is not a valid name, so just ignore the validation step
            return LicenseState.Error;
        }

        /// <summary>
        /// Writes a LicenseConfiguration with default values at the path when no file exists there,
        /// so the load that follows has something to read.
        /// </summary>
        private void CheckIfLicenseFileExists(string applicationName, string applicationLicenseConfigurationPath)
        {
            if (!File.Exists(applicationLicenseConfigurationPath))
            {
                //Configuration file does not exist, so create it for first time with default values
                LicenseConfiguration temp = new LicenseConfiguration();
                temp.SaveToFile(applicationLicenseConfigurationPath);
            }
        }

        /// <summary>
        /// Same key and trial logic as LoadAndValidateLicenseInfomation, but for a configuration
        /// the caller already holds. It replaces the stored configuration, so FirstName and
        /// LastName read from it afterwards.
        /// </summary>
        public LicenseState ValidateLicenseInformation(LicenseConfiguration config, string applicationLicenseConfigurationPath)
        {
            _licenseConfig = config;
            
            if (_licenseConfig != null)
            {
                PG.SerialKeyMaker.Utility.API.ValidatedKey vk = serialKeyMakerApi.ValidateKey(_licenseConfig.LicenseCode, serialKeyMakerApi.LocalMachineCode);

                if (vk.IsCurrentlyValid && !vk.Expires)
                {
                    return LicenseState.Valid;
                }
                else
                {
                    //License is not permanent
                    if (CheckIfLicenseIsInTrial())
                    {
                        //Is in trial
                        return LicenseState.InTrial;
                    }
                    else
                    {
                        return LicenseState.Expired;
                    }
                }
            }
            else
            {
                //Save the license information into its own configuration
                _licenseConfig.SaveToFile(applicationLicenseConfigurationPath);
            }

            return LicenseState.Error;
        }

        /// <summary>
        /// Returns true only when the record is not flagged expired and both days and hours remain;
        /// on true it also starts the hourly timer.
        /// </summary>
        private bool CheckIfLicenseIsInTrial()
        {
            //Check to see if the file exists in the specified location, if not create the file          
            CreateFileEntryIfRunningForFirstTime();

            // The usage file is read again after the first-run step, so the checks below see what
            // is on disk.
            try
            {
                _applicationUsageConfig = ApplicationUsageConfiguration.LoadFromFile(_keyFilePath);
            }
            catch (Exception ex)
            {
                //Cannot load file                             
            }

            // The order matters: the days and hours checks update RemainingTrialDays and
            // RemainingTrialHours only when the checks before them pass.
            if (CheckIfTrialModeNotExpired())
            {
                if (CheckIfDaysNotExpired())
                {
                    if (CheckIfHoursNotExpired())
                    {
                        //Start countdown timer for hours
                        StartTrialCountdownTimer();
                        return true;   //Is still in trial mode, not expired
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Makes sure the folder, the file and a record for ApplicationName exist. A new record
        /// starts the trial clock from now, so this runs before any limit is checked.
        /// </summary>
        private void CreateFileEntryIfRunningForFirstTime()
        {
            try
            {
                //Create folder if does not exist
                if (!Directory.Exists(_keyDirectoryPath))
                {
                    Directory.CreateDirectory(_keyDirectoryPath);
                }

                //Create file entry if does not exist
                if (!File.Exists(_keyFilePath))
                {
                    //First time for machine, or application accessed
                    AddEntry();
                }
                else
                {
                    //File exist but still need to check if this application was accessed for the first time or not
                    _applicationUsageConfig = ApplicationUsageConfiguration.LoadFromFile(_keyFilePath);
                    // Despite its name, this flag stays true when no record matches, and true
                    // means a record must be added.
                    bool groupExists = true;
                    
                    foreach (SSTApplicationUsageDataType data in _applicationUsageConfig.ApplicationUsageData)
                    {
                        if (data.ApplicationName == ApplicationName)
                        {
                            //Application exists record, so it is not the first time using the application for this machine
                            groupExists = false;
                            break;
                        }
                    }

                    // A record is added only for a name not yet in the file, so an existing
                    // FirstUsageDate is never reset.
                    if (groupExists)
                    {
                        //First time using this application for this machine.  Need to save information for ease of checking
                         AddEntry();
                    }
                }
                
                // Runs on every call, so the access rule is applied again even when the file
                // already existed.
                GrantAccessToAllUsers(_keyFilePath);
            }
            catch (Exception ex)
            {
                //Unable to create file or write at the location
            }
        }

        /// <summary>
        /// Adds a fresh record for ApplicationName with the current time and zero hours, and writes
        /// the whole collection to the usage file. Save errors are swallowed, so the record may
        /// exist only in memory.
        /// </summary>
        private void AddEntry()
        {
            SSTApplicationUsageDataType data = new SSTApplicationUsageDataType();
            data.ApplicationName = ApplicationName;
            data.FirstUsageDate = DateTime.Now;
            data.NoOfHoursRun = 0;

            // Creates an empty collection when nothing has been loaded yet, as on a machine with
            // no usage file.
            if (_applicationUsageConfig == null)
            {
                _applicationUsageConfig = new ApplicationUsageConfiguration();
            }
            _applicationUsageConfig.ApplicationUsageData.Add(data);
            
            try
            {
               _applicationUsageConfig.SaveToFile(_keyFilePath);
            }
            catch (Exception ex)
            {
               
            }
        }

        /// <summary>
        /// Adds an allow rule giving the World SID (every account) full control, so any user on the
        /// machine can read and update the shared usage file. It returns true whenever it does not
        /// throw.
        /// </summary>
        private bool GrantAccessToAllUsers(string fullPath)
        {
            DirectoryInfo directoryInfo = new DirectoryInfo(fullPath);
            DirectorySecurity directorySecurity = directoryInfo.GetAccessControl();

            // Add World user account.
            directorySecurity.AddAccessRule(new FileSystemAccessRule(
                new SecurityIdentifier(WellKnownSidType.WorldSid, null),
                FileSystemRights.FullControl,
                InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
                PropagationFlags.NoPropagateInherit,
                AccessControlType.Allow));
            // The rule takes effect only once the changed security is written back.
            directoryInfo.SetAccessControl(directorySecurity);

            return true;
        }

        /// <summary>
        /// Returns false only if the matching record carries IsTrialExpired; when no record
        /// matches, it returns true.
        /// </summary>
        private bool CheckIfTrialModeNotExpired()
        {
            foreach (SSTApplicationUsageDataType data in _applicationUsageConfig.ApplicationUsageData)
            {
                if (data.ApplicationName == ApplicationName)
                {
                    if (data.IsTrialExpired)
                    {
                        return false;
                    }
                }              
            }

            return true;
        }

        private bool CheckIfDaysNotExpired()
        {
            try
            {
                foreach (SSTApplicationUsageDataType data in _applicationUsageConfig.ApplicationUsageData)
                {
                    if (data.ApplicationName == ApplicationName)
                    {
                        // Convert.ToInt32 rounds to the nearest whole day, with halves going to
                        // the even number. For example, 29.6 days becomes 30, which leaves 0 days,
                        // and the trial is over.
                        int _noOfDays = Convert.ToInt32((DateTime.Now - data.FirstUsageDate).TotalDays);

                        // For example, a first use 10.2 days ago rounds to 10, so 30 - 10 leaves
                        // 20 days.
                        RemainingTrialDays = TotalTrialDays - _noOfDays;

                        if (RemainingTrialDays <= 0)
                        {
                            //Trail has expired
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {

            }

            return true;
        }

        /// <summary>
        /// Sets RemainingTrialHours from the matching record. For example, 97 hours run leaves 3,
        /// and the check fails once 100 hours have been run.
        /// </summary>
        public bool CheckIfHoursNotExpired()
        {
            try
            {
                foreach (SSTApplicationUsageDataType data in _applicationUsageConfig.ApplicationUsageData)
                {
                    if (data.ApplicationName == ApplicationName)
                    {
                        RemainingTrialHours = TotalTrialHours - data.NoOfHoursRun;

                        if (RemainingTrialHours <= 0)
                        {
                            //Trail has expired
                            return false;
                        }
                    }
                }
            }
            catch (Exception ex)
            {

            }

            return true;
        }

        /// <summary>
        /// The interval is 60 * 60 * 1000 = 3,600,000 ms, one hour. Only whole hours of uptime are
        /// counted, so a session shorter than an hour adds nothing.
        /// </summary>
        private void StartTrialCountdownTimer()
        {
            // Create a timer and set a one hour interval.
            _trialCountDownTimer = new System.Timers.Timer(60 * 60 * 1000);

            // Hook up the Elapsed event for the timer. 
            _trialCountDownTimer.Elapsed += new ElapsedEventHandler(TrialCountDownTimer_TimerElapsed);
            // Once enabled, Elapsed is raised on a thread-pool thread each hour until
            // StopTrialCountdownTimer disables the timer.
            _trialCountDownTimer.Enabled = true;
        }

        /// <summary>
        /// Runs once each hour while the trial holds. It adds one hour to this application's
        /// record, marks the record expired at the limit, and always saves the whole collection
        /// back to the usage file.
        /// </summary>
        private void TrialCountDownTimer_TimerElapsed(Object source, ElapsedEventArgs e)
        {
            try
            {
                foreach (SSTApplicationUsageDataType data in _applicationUsageConfig.ApplicationUsageData)
                {
                    if (data.ApplicationName == ApplicationName)
                    {
                        data.NoOfHoursRun++;

                        // For example, 99 hours become 100, and 100 - 100 = 0, so the record is
                        // flagged expired and the timer stops; the next check then returns
                        // Expired.
                        if ((TotalTrialHours - data.NoOfHoursRun) <= 0)
                        {
                            //Trail has expired
                            data.IsTrialExpired = true;

                            //Stop timer.  No need to continue, trial is over
                            StopTrialCountdownTimer();
                            break;
                        }
                    }
                }

                //Save file
                _applicationUsageConfig.SaveToFile(_keyFilePath);
            }
            catch (Exception ex)
            {
                
            }
        }

        /// <summary>
        /// Disables and detaches the timer, then drops the reference so that a later trial check
        /// can start a new one.
        /// </summary>
        private void StopTrialCountdownTimer()
        {
            if (_trialCountDownTimer != null)
            {
                _trialCountDownTimer.Enabled = false;

                _trialCountDownTimer.Elapsed -= new ElapsedEventHandler(TrialCountDownTimer_TimerElapsed);
                _trialCountDownTimer = null;
            }
        }

        public LicenseConfiguration GetStoredLicenseInformation(string applicationLicenseConfigurationPath)
        {
            if (File.Exists(applicationLicenseConfigurationPath))
            {
                // The loaded configuration also becomes the one that FirstName and LastName read
                // and write.
                return _licenseConfig = LicenseConfiguration.LoadFromFile(applicationLicenseConfigurationPath);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Only writes the given configuration to disk; it does not change the configuration stored
        /// in this object.
        /// </summary>
        public void SaveLicenseInformation(LicenseConfiguration config, string applicationLicenseConfigurationPath)
        {
            config.SaveToFile(applicationLicenseConfigurationPath);
        }

        /// <summary>
        /// Checks a key against the given machine code and returns IsCurrentlyValid alone. Unlike
        /// the license checks, a key with an expiry still passes here.
        /// </summary>
        public bool ValidateActivationCode(string key, int machineCode)
        {
            ValidatedKey vk = serialKeyMakerApi.ValidateKey(key, machineCode);
            return vk.IsCurrentlyValid;
        }
    
    }

}
