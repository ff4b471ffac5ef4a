/*
 * Shows a startup window with the product version and the license status, then closes itself after
 * 10 seconds or when the user clicks the viewbox. The constructor validates the license once and
 * keeps the result in mLicenseState. Both ways of closing use that state to set DialogResult:
 * false when the license has expired and true in every other state, including Error. Setting
 * DialogResult requires that the window was opened with ShowDialog.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Diagnostics;
using System.Reflection;

namespace CyclopsLogger
{
    public partial class StartupWindow : Window
    {
        LicenseValidator mLicenseValidator = new LicenseValidator();
        DispatcherTimer mTimer = new DispatcherTimer();
        LicenseState mLicenseState;
   
        #region Run-Time Code

        public StartupWindow()
        {
            InitializeComponent();
         
            // Prefixes the executing assembly's product version with "V", so version 1.2.3 shows
            // as "V1.2.3".
            this.tbVersion.Text = "V" + FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductVersion;

        


            mLicenseState = mLicenseValidator.LoadAndValidateLicenseInfomation("SpotViewer", "C:\\Example Vendor\\Cyclops Logger\\License.xml");
       

            // Each message comes from a resource lookup; TryFindResource returns null for a
            // missing key, and a null concatenates as empty text.
            switch (mLicenseState)
            {
                case LicenseState.Error:
                    {
                        tbLicenseState.Text = (string)TryFindResource("LicenseValidationErrorStr");
                        break;
                    }
                case LicenseState.Expired:
                    {
                        
                        tbLicenseState.Text = (string)TryFindResource("LicenseExpiredStr");
                        break;
                    }
                case LicenseState.Valid:
                    {
                        
                        tbLicenseState.Text = (string)TryFindResource("LicensedToStr") + " " + mLicenseValidator.FirstName + " " + mLicenseValidator.LastName;
                        break;
                    }
                case LicenseState.InTrial:
                    {
                        // With 5 days and 3 hours left this reads: trial text, "5", days text,
                        // then "(3 hours text)".
                        tbLicenseState.Text = (string)TryFindResource("TrialExpiresStr") + " " + mLicenseValidator.RemainingTrialDays.ToString()+ " " + (string)TryFindResource("DaysStr") + " (" + mLicenseValidator.RemainingTrialHours.ToString()+ " " + (string)TryFindResource("HoursStr") + ")";
                        break;
                    }
            }
     
      

            #endregion

            StartCloseTimer();
        }

        private void StartCloseTimer()
        {

            // mTimer is a field rather than a local so that StopCloseTimer can stop it when the
            // user clicks.
            mTimer.Interval = TimeSpan.FromSeconds(10);
            mTimer.Tick += new EventHandler(TimerTick);
            mTimer.Start();
        }

        private void StopCloseTimer()
        {
            mTimer.Stop();
            // Same result rule as TimerTick: only Expired returns false.
            if (mLicenseState == LicenseState.Expired)
            {
                DialogResult = false;
            }
            else
            {
                DialogResult = true;
            }
            Close();

        }

        private void TimerTick(object sender, EventArgs e)
        {
            DispatcherTimer timer = (DispatcherTimer)sender;
            timer.Stop();
            // Unsubscribing after Stop keeps the handler from running a second time.
            timer.Tick -= new EventHandler(TimerTick);

            if (mLicenseState == LicenseState.Expired)
            {
                DialogResult = false;
            }
            else
            {
                DialogResult = true;
            }
            Close();
        }

      

        private void Viewbox_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // A click closes the window early with the same dialog result the timer would give.
            StopCloseTimer();
        }
        

   
    }

}
