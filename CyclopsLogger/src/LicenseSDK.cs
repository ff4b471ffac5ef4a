using System.Timers;
using DalneTec.SST.Common;
using LicenseServer;

namespace CyclopsLogger
{
    /// <summary>
    /// What the licence page uses: the licence state and trial from LicenseValidator, the licence file,
    /// and the licence server that issues keys, which a timer pings for availability.
    /// </summary>
    public class LicenseSDK
    {
        private LicenseValidator mLicenseValidator = new LicenseValidator();
        private LicenseServerClient mLicenseServer = new LicenseServerClient();
        private Timer mPingTimer = new Timer(30 * 1000);

        public LicenseModel LicenseModel { get; } = new LicenseModel();

        public int RemainingTrialDays { get { return mLicenseValidator.RemainingTrialDays; } }
        public int RemainingTrialHours { get { return mLicenseValidator.RemainingTrialHours; } }
        public string UsersFirstName { get { return mLicenseValidator.FirstName; } }
        public string UsersLastName { get { return mLicenseValidator.LastName; } }

        public LicenseSDK()
        {
            mPingTimer.Elapsed += (sender, e) => LicenseModel.IsLicenseServerAvailable = mLicenseServer.IsAvailable();
            mPingTimer.Start();
        }

        public void ValidateLicense(string applicationName)
        {
            LicenseState state = mLicenseValidator.LoadAndValidateLicenseInfomation(applicationName, LicenseModel.LicensePath);
            LicenseModel.FirstName = mLicenseValidator.FirstName;
            LicenseModel.LastName = mLicenseValidator.LastName;
            LicenseModel.LicenseCurrentState = state;
        }

        public void StopPingTimer()
        {
            mPingTimer.Stop();
        }

        public string GetLicenseKey()
        {
            return mLicenseServer.GetLicenseKey(LicenseModel.ActivationKey, mLicenseValidator.MachineCode, LicenseModel.FirstName,
                LicenseModel.LastName, LicenseModel.Organisation, LicenseModel.JobTitle, LicenseModel.Email);
        }

        /// <summary>
        /// A key the validator accepts for this machine becomes the stored licence code; any other key
        /// changes nothing.
        /// </summary>
        public void ActivateLicense()
        {
            LicenseModel.IsActivationKeyValid = mLicenseValidator.ValidateActivationCode(LicenseModel.ActivationKey, mLicenseValidator.MachineCode);
            if (LicenseModel.IsActivationKeyValid)
            {
                LicenseConfiguration config = GetLicenseConfiguration();
                config.LicenseCode = LicenseModel.ActivationKey;
                mLicenseValidator.SaveLicenseInformation(config, LicenseModel.LicensePath);
                ValidateLicense(LicenseModel.ApplicationName);
            }
        }

        public void SaveLicenseInformation()
        {
            mLicenseValidator.SaveLicenseInformation(GetLicenseConfiguration(), LicenseModel.LicensePath);
        }

        public void SaveLicenseInfoToFile(string fileName)
        {
            mLicenseValidator.SaveLicenseInformation(GetLicenseConfiguration(), fileName);
        }

        // The stored licence (its code kept as it is) with the names the page holds.
        private LicenseConfiguration GetLicenseConfiguration()
        {
            LicenseConfiguration config = mLicenseValidator.GetStoredLicenseInformation(LicenseModel.LicensePath) ?? new LicenseConfiguration();
            config.FirstName = LicenseModel.FirstName;
            config.LastName = LicenseModel.LastName;
            return config;
        }
    }
}
