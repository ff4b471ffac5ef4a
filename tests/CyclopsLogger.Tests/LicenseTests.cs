/*
 * Exercises the trial rules of LicenseValidator by seeding the shared usage store (and sometimes a
 * licence file) before calling LoadAndValidateLicenseInfomation, then checking the returned state,
 * the remaining counts and what the validator wrote back. The constructor clears the store so
 * every test starts from a first run unless it seeds one. Dispose removes the store, the temporary
 * licence folder, and the store folder too when the constructor found it absent. WriteStore seeds
 * the store with exactly one usage entry.
 */
using System;
using System.IO;
using System.Linq;
using DalneTec.SST.Common;
using Xunit;

namespace CyclopsLogger.Tests
{
    // The trial store is the validator's own (CommonApplicationData\Windows\appdata.xml, reached through
    // MONO_IOMAP=all); each test lays it out as it needs and removes it afterwards.
    public class LicenseTests : IDisposable
    {
        /// <summary>
        /// Entries in the store are matched by application name, so the other-application test
        /// depends on this differing from its "OtherApp".
        /// </summary>
        private const string AppName = "LicenseTestsApp";
        private readonly string mStoreDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Windows\";
        private readonly string mStorePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\Windows\appdata.xml";
        // The licence file's folder doesn't exist until the validator makes it, as on a first run.
        private readonly string mLicenseDir = Path.Combine(Path.GetTempPath(), "LicenseTests_" + Guid.NewGuid().ToString("N"));
        private string mLicensePath => Path.Combine(mLicenseDir, "License.xml");
        /// <summary>
        /// Recorded before any test writes, so Dispose deletes the store folder only when a test
        /// created it and leaves an existing one in place.
        /// </summary>
        private readonly bool mStoreDirExisted;

        public LicenseTests()
        {
            mStoreDirExisted = Directory.Exists(mStoreDir);
            // Removes any entry from an earlier run, so an unseeded test meets an empty store.
            File.Delete(mStorePath);
        }

        public void Dispose()
        {
            File.Delete(mStorePath);
            if (Directory.Exists(mLicenseDir))
                Directory.Delete(mLicenseDir, true);
            // Non-recursive delete: the store file is already gone, so the folder is expected to
            // be empty here.
            if (!mStoreDirExisted && Directory.Exists(mStoreDir))
                Directory.Delete(mStoreDir);
        }

        /// <summary>
        /// Replaces the store with a single entry; CreateDirectory comes first because the folder
        /// may not exist after the constructor.
        /// </summary>
        private void WriteStore(DateTime firstUsage, int hoursRun, bool isTrialExpired, string applicationName = AppName)
        {
            Directory.CreateDirectory(mStoreDir);
            ApplicationUsageConfiguration store = new ApplicationUsageConfiguration();
            store.ApplicationUsageData.Add(new SSTApplicationUsageDataType
            {
                ApplicationName = applicationName, FirstUsageDate = firstUsage, NoOfHoursRun = hoursRun, IsTrialExpired = isTrialExpired
            });
            store.SaveToFile(mStorePath);
        }

        [Fact]
        public void FirstRun_IsInTrialWithFullDaysAndHours_AndStartsTheTrialInTheStore()
        {
            LicenseValidator validator = new LicenseValidator();

            // With no entry, the validator reports a fresh trial with the full allowance of 30
            // days and 100 hours.
            Assert.Equal(LicenseState.InTrial, validator.LoadAndValidateLicenseInfomation(AppName, mLicensePath));
            Assert.Equal(30, validator.RemainingTrialDays);
            Assert.Equal(100, validator.RemainingTrialHours);

            // Single throws on zero or several matches, so this also proves exactly one entry was
            // added for the application.
            SSTApplicationUsageDataType entry = ApplicationUsageConfiguration.LoadFromFile(mStorePath)
                .ApplicationUsageData.Single(d => d.ApplicationName == AppName);
            // A start date within five minutes of now shows the trial began on this call, with no
            // hours counted yet.
            Assert.True((DateTime.Now - entry.FirstUsageDate).TotalMinutes < 5);
            Assert.Equal(0, entry.NoOfHoursRun);
            Assert.True(File.Exists(mLicensePath));
        }

        [Fact]
        public void StoreEntryOlderThan30Days_IsExpired()
        {
            // Hours are 0 and the expired flag is false, so the 31-day-old start date alone must
            // end the trial.
            WriteStore(DateTime.Now.AddDays(-31), 0, false);

            Assert.Equal(LicenseState.Expired, new LicenseValidator().LoadAndValidateLicenseInfomation(AppName, mLicensePath));
        }

        [Fact]
        public void NilRootLicenceFile_ExpiredTrialStaysExpired()
        {
            WriteStore(DateTime.Now.AddDays(-31), 0, false);
            Directory.CreateDirectory(mLicenseDir);
            // A licence file whose root element is nil must not turn an expired trial into any
            // other state.
            File.WriteAllText(mLicensePath, "<?xml version=\"1.0\"?><LicenseConfiguration xsi:nil=\"true\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" />");

            Assert.Equal(LicenseState.Expired, new LicenseValidator().LoadAndValidateLicenseInfomation(AppName, mLicensePath));
        }

        [Fact]
        public void HundredHoursUsed_IsExpired()
        {
            // A start date of today with 100 hours, the full allowance, shows hours alone expire
            // the trial.
            WriteStore(DateTime.Now, 100, false);

            Assert.Equal(LicenseState.Expired, new LicenseValidator().LoadAndValidateLicenseInfomation(AppName, mLicensePath));
        }

        [Fact]
        public void StoreHoldingOnlyAnotherApplication_StartsThisApplicationsTrial()
        {
            // This entry is expired on every count, yet it must not affect AppName, whose own
            // entry is added alongside it.
            WriteStore(DateTime.Now.AddDays(-40), 100, true, "OtherApp");

            Assert.Equal(LicenseState.InTrial, new LicenseValidator().LoadAndValidateLicenseInfomation(AppName, mLicensePath));
            Assert.Contains(ApplicationUsageConfiguration.LoadFromFile(mStorePath).ApplicationUsageData, d => d.ApplicationName == AppName);
        }

        [Fact]
        public void StoredKeyIsNeverValid_TrialMarkedExpiredStaysExpired()
        {
            // Fresh date and zero hours with the flag set: the flag alone expires the trial, and
            // the saved licence code does not change that.
            WriteStore(DateTime.Now, 0, true);
            new LicenseConfiguration { LicenseCode = "12345-ABCDE-67890", FirstName = "A", LastName = "B" }.SaveToFile(mLicensePath);
            LicenseValidator validator = new LicenseValidator();

            Assert.Equal(LicenseState.Expired, validator.LoadAndValidateLicenseInfomation(AppName, mLicensePath));
            // The same code checked against this machine's code is rejected.
            Assert.False(validator.ValidateActivationCode("12345-ABCDE-67890", validator.MachineCode));
        }

        [Fact]
        public void EmptyApplicationName_IsError()
        {
            // An empty application name yields Error rather than starting a trial.
            Assert.Equal(LicenseState.Error, new LicenseValidator().LoadAndValidateLicenseInfomation("", mLicensePath));
        }
    }
}
