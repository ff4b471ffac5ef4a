/*
 * Drives the license page: it builds a license SDK object, binds the page to its license model and
 * validates the license for the configured application name. Property-change notifications from
 * the model feed back into the page. A change of license state rewrites the displayed status text
 * from localized resources. Changes to the e-mail confirmation or server availability flags
 * re-decide which action buttons are visible. Button handlers hand requests for a key, activation
 * and saving to the SDK, and navigate back when the page closes.
 */
using System;
using System.Reflection;
using System.Windows.Controls;
using System.ComponentModel;
using System.Diagnostics;
using System.IO.Ports;
using System.Windows.Navigation;
using Telerik.Windows.Controls;
using System.Windows;
using System.Windows.Threading;
using System.Xml.Serialization;
using System.Windows.Markup;
using Xceed.Wpf.Toolkit;
using System.Windows.Interop;
using Microsoft.Win32;
using System.Windows.Media.Media3D;
using System.Timers;
using System.Xml.XPath;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for LicensePage.xaml
    /// </summary>
    public partial class LicensePage : Page
    {
        /// <summary>
        /// Created once in the constructor; its LicenseModel is both the page's binding source and
        /// the source of the property-change events this page reacts to.
        /// </summary>
        private LicenseSDK mLicenseSDK;
       
        #region Constructor/Destructor


        public LicensePage()
        {
            InitializeComponent();

            mLicenseSDK = new LicenseSDK();

            // Validation below uses this name, so it must be set before ValidateLicense is called.
            mLicenseSDK.LicenseModel.ApplicationName = "SpotViewer";
            // Takes the product version from the file version resource of the assembly containing
            // this page.
            mLicenseSDK.LicenseModel.ProductVersion = System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly().Location).ProductVersion;
            mLicenseSDK.LicenseModel.LicensePath = "C:\\Example Vendor\\Cyclops Logger\\License.xml";

            this.DataContext = mLicenseSDK.LicenseModel;

            // Subscribed before ValidateLicense so that any property changes raised during
            // validation already reach the handler and update the status text and buttons.
            mLicenseSDK.LicenseModel.PropertyChanged += LicenseModel_PropertyChanged;

            mLicenseSDK.ValidateLicense(mLicenseSDK.LicenseModel.ApplicationName);
            // Called directly as well, so the buttons match the state even if validation raised no
            // flag changes.
            SetLicenseButtonStates();
        }

        #endregion

        #region Private event handlers

        /// <summary>
        /// Dispatches on the changed property name. Only LicenseCurrentState continues to the
        /// second switch. The two flag properties just recompute button visibility, and every other
        /// property is ignored.
        /// </summary>
        private void LicenseModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            string propName = e.PropertyName;

            switch (propName)
            {
                // Break, not return: leaves the first switch so the second switch can rebuild
                // LicenseStateString for the new state.
                case "LicenseCurrentState":
                    break;
                case "IsEmailConfirmationValid":
                    SetLicenseButtonStates();
                    return;
                case "IsLicenseServerAvailable":
                    SetLicenseButtonStates();
                    return;
                default:
                    return;
            }

            // Each known state maps to a resource-based status string; unlisted states leave the
            // previous string unchanged.
            switch (mLicenseSDK.LicenseModel.LicenseCurrentState)
            {
                case LicenseState.Error:
                    mLicenseSDK.LicenseModel.LicenseStateString =
                        (String)TryFindResource("LicenseValidationErrorStr");
                    break;
                case LicenseState.Expired:
                    mLicenseSDK.LicenseModel.LicenseStateString =
                        (String)TryFindResource("LicenseExpiredStr");
                    break;
                case LicenseState.InTrial:
                    // With 5 remaining days and 3 remaining hours this yields "<TrialExpiresStr> 5
                    // <DaysStr> (3 <HoursStr>)". A resource that TryFindResource cannot find casts
                    // to null and concatenates as empty text.
                    mLicenseSDK.LicenseModel.LicenseStateString =
                            (String)TryFindResource("TrialExpiresStr") + " " + mLicenseSDK.RemainingTrialDays.ToString() + " " +
                             (String)TryFindResource("DaysStr") + " (" + mLicenseSDK.RemainingTrialHours.ToString() + " " +
                                (String)TryFindResource("HoursStr") + ")";
                    break;
                case LicenseState.Valid:
                    // No separator is inserted after the LicensedToStr text, so any spacing must
                    // come from the resource itself.
                    mLicenseSDK.LicenseModel.LicenseStateString =
                       (String)TryFindResource("LicensedToStr") + mLicenseSDK.UsersFirstName + " " +
                                               mLicenseSDK.UsersLastName;
                    // Locks the form once licensed; SetLicenseButtonStates then returns early for
                    // the Valid state, so these hidden buttons are not shown again.
                    SetSoftwareLicensedState(true);
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Makes every entry box read-only and hides the send, save, activate and send-info
        /// controls.
        /// </summary>
        private void SetSoftwareLicensedState(bool isLicensed)
        {
            tbActivationKey.IsReadOnly = true;
            tbFirstName.IsReadOnly = true;
            tbLastName.IsReadOnly = true;
            tbOrganisation.IsReadOnly = true;
            tbJobTitle.IsReadOnly = true;
            tbEmail.IsReadOnly = true;
            tbEmailConfirmation.IsReadOnly = true;
            tbLicenseKey.IsReadOnly = true;

            btnSend.Visibility = Visibility.Hidden;
            btnSaveToFile.Visibility = Visibility.Hidden;
            btnActivate.Visibility = Visibility.Hidden;
            cbSendInfo.Visibility = Visibility.Hidden;
        }

       
        #endregion

        #region Private/Protected methods
        /// <summary>
        /// Picks one of three layouts: server reachable shows Send, unreachable shows Save to file,
        /// and invalid input hides both. The send-info checkbox is shown whenever the input is
        /// valid.
        /// </summary>
        private void SetLicenseButtonStates()
        {
            if (mLicenseSDK.LicenseModel.LicenseCurrentState == LicenseState.Valid)
                return;

            // Both the e-mail confirmation and the activation key must be valid before any submit
            // option appears.
            if (mLicenseSDK.LicenseModel.IsEmailConfirmationValid == true &&
                mLicenseSDK.LicenseModel.IsActivationKeyValid == true)
            {
                if (mLicenseSDK.LicenseModel.IsLicenseServerAvailable == true)
                {
                    // Dispatcher.Invoke runs the visibility changes synchronously on the page's UI
                    // thread, whichever thread raised the property change.
                    this.Dispatcher.Invoke(DispatcherPriority.Normal, new Action(
                        delegate()
                        {
                            btnSend.Visibility = Visibility.Visible;
                            cbSendInfo.Visibility = Visibility.Visible;
                            btnSaveToFile.Visibility = Visibility.Hidden;
                        }
                        ));
                }
                else
                {
                    this.Dispatcher.Invoke(DispatcherPriority.Normal, new Action(
                        delegate()
                        {
                            btnSend.Visibility = Visibility.Hidden;
                            cbSendInfo.Visibility = Visibility.Visible;
                            btnSaveToFile.Visibility = Visibility.Visible;
                        }
                        ));
                }
            }
            else
            {
                this.Dispatcher.Invoke(DispatcherPriority.Normal, new Action(
                        delegate()
                        {
                            btnSend.Visibility = Visibility.Hidden;
                            btnSaveToFile.Visibility = Visibility.Hidden;
                            cbSendInfo.Visibility = Visibility.Hidden;
                        }
                        ));
            }
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // The ping timer is stopped before saving and leaving, so it does not keep running
            // after the page closes.
            mLicenseSDK.StopPingTimer();

            mLicenseSDK.SaveLicenseInformation();

            // An expired license steps back two navigation entries instead of one.
            if (mLicenseSDK.LicenseModel.LicenseCurrentState == LicenseState.Expired)
            {
                NavigationService.GoBack();
                NavigationService.GoBack();
            }
            else
                NavigationService.GoBack();
        }

        private void btnSend_Click(object sender, RoutedEventArgs e)
        {
            // The key returned by the SDK is written into the read-only license key box.
            string key = mLicenseSDK.GetLicenseKey();
            tbLicenseKey.Text = key;
        }

        private void btnActivate_Click(object sender, RoutedEventArgs e)
        {
            mLicenseSDK.ActivateLicense();
        }

        private void btnSaveToFile_Click(object sender, RoutedEventArgs e)
        {
            // Defaults to LicenseInfo.xml in the user's Personal (Documents) folder. Nothing is
            // saved unless the dialog returns OK.
            System.Windows.Forms.SaveFileDialog saveFile = new System.Windows.Forms.SaveFileDialog();
            saveFile.Filter = "xml Files(*.xml)|*.xml|All(*.*)|*";
            saveFile.FileName = "LicenseInfo.xml";
            saveFile.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
            
            if (saveFile.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                mLicenseSDK.SaveLicenseInfoToFile(saveFile.FileName);
            }
        }

        
        #endregion

    }
}
