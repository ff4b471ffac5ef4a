/*
 * Shows a progress page that, after a fixed 20-second delay, replaces its progress bar and status
 * text with a success button. The constructor starts a one-shot DispatcherTimer, and its tick
 * calls DownloadCompleted to swap which controls are visible. Cancel returns to the previous page.
 * Success first removes the newest back-stack entry, so navigation lands one page further back.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Windows.Threading;
using ThreadingComponent;

namespace CyclopsLogger
{
    public partial class SendRouteProgressPage : Page
    {
        public SendRouteProgressPage()
        {
            InitializeComponent();
            // Hidden keeps the button's layout space; it only becomes visible in
            // DownloadCompleted.
            btnSuccess.Visibility = System.Windows.Visibility.Hidden;
           
            StartTimer();

        }

        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            this.NavigationService.GoBack();
        }

        private void btnSuccess_Click(object sender, RoutedEventArgs e)
        {
            // Dropping the newest back-stack entry makes the following GoBack skip the page that
            // opened this one.
            this.NavigationService.RemoveBackEntry();
            this.NavigationService.GoBack();

        }

        private void StartTimer()
        {
            DispatcherTimer timer = new DispatcherTimer();
            // The delay is fixed; nothing here measures real progress.
            timer.Interval = TimeSpan.FromSeconds(20);
            timer.Tick += new EventHandler(TimerTick);
            timer.Start();
        }

        private void TimerTick(object sender, EventArgs e)
        {
            DispatcherTimer timer = (DispatcherTimer)sender;
            // Stopping and unsubscribing makes the timer fire once, so DownloadCompleted runs a
            // single time.
            timer.Stop();
            timer.Tick -= new EventHandler(TimerTick);

            DownloadCompleted();
            

        }

        private void DownloadCompleted()
        {
            pbProgressCtrl.Visibility = System.Windows.Visibility.Hidden;
            tbDownloadStatus.Visibility = System.Windows.Visibility.Hidden;

            btnSuccess.Visibility = System.Windows.Visibility.Visible;
            btnCancel.Visibility = System.Windows.Visibility.Hidden;

        
        }

    }
}
