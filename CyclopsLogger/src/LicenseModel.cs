using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace CyclopsLogger
{
    /// <summary>
    /// What the licence page shows and what a user types on it. Every change raises PropertyChanged
    /// under the property's name.
    /// </summary>
    public class LicenseModel : INotifyPropertyChanged
    {
        private string mApplicationName, mProductVersion, mLicensePath, mLicenseStateString;
        private string mActivationKey, mFirstName, mLastName, mOrganisation, mJobTitle, mEmail, mEmailConfirmation, mLicenseKey;
        private LicenseState mLicenseCurrentState = LicenseState.Error;
        private bool mIsEmailConfirmationValid, mIsActivationKeyValid, mIsLicenseServerAvailable;

        public event PropertyChangedEventHandler PropertyChanged;

        public string ApplicationName { get { return mApplicationName; } set { Set(ref mApplicationName, value); } }
        public string ProductVersion { get { return mProductVersion; } set { Set(ref mProductVersion, value); } }
        public string LicensePath { get { return mLicensePath; } set { Set(ref mLicensePath, value); } }
        // Raised on every validation, so the page fills in the state text even when the state is unchanged.
        public LicenseState LicenseCurrentState
        {
            get { return mLicenseCurrentState; }
            set { mLicenseCurrentState = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LicenseCurrentState")); }
        }
        public string LicenseStateString { get { return mLicenseStateString; } set { Set(ref mLicenseStateString, value); } }

        public string ActivationKey { get { return mActivationKey; } set { Set(ref mActivationKey, value); } }
        public string FirstName { get { return mFirstName; } set { Set(ref mFirstName, value); } }
        public string LastName { get { return mLastName; } set { Set(ref mLastName, value); } }
        public string Organisation { get { return mOrganisation; } set { Set(ref mOrganisation, value); } }
        public string JobTitle { get { return mJobTitle; } set { Set(ref mJobTitle, value); } }
        public string LicenseKey { get { return mLicenseKey; } set { Set(ref mLicenseKey, value); } }

        // The email counts as confirmed once it is given and typed the same twice.
        public string Email
        {
            get { return mEmail; }
            set { Set(ref mEmail, value); IsEmailConfirmationValid = !string.IsNullOrEmpty(mEmail) && mEmail == mEmailConfirmation; }
        }
        public string EmailConfirmation
        {
            get { return mEmailConfirmation; }
            set { Set(ref mEmailConfirmation, value); IsEmailConfirmationValid = !string.IsNullOrEmpty(mEmail) && mEmail == mEmailConfirmation; }
        }

        public bool IsEmailConfirmationValid { get { return mIsEmailConfirmationValid; } set { Set(ref mIsEmailConfirmationValid, value); } }
        public bool IsActivationKeyValid { get { return mIsActivationKeyValid; } set { Set(ref mIsActivationKeyValid, value); } }
        public bool IsLicenseServerAvailable { get { return mIsLicenseServerAvailable; } set { Set(ref mIsLicenseServerAvailable, value); } }

        private void Set<T>(ref T field, T value, [CallerMemberName] string propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
