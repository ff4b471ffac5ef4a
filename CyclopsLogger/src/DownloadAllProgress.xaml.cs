/*
 * Shows the outcome of a full memory download, or a failure after a 180-second timeout, whichever
 * comes first. The constructor starts the timer and subscribes to the view model's completion
 * event. Both paths go through StopTimer, which stops the timer, drops both handlers and swaps in
 * the success buttons. On timeout, DownloadFailed then runs and replaces those buttons with the
 * failure button. The buttons then leave the page through the navigation journal.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media.Animation;
using ThreadingComponent;

namespace CyclopsLogger
{
    public partial class DownloadAllProgress : Page
    {
        private MyViewModel mViewModel;
        private System.Windows.Threading.DispatcherTimer mtimer = null;

        public DownloadAllProgress(MyViewModel mViewModel)
        {
            this.mViewModel = mViewModel;
            InitializeComponent();

            // The timer starts before the completion handler is attached, so the 180-second limit
            // covers the whole wait.
            StartTimer();
            // The outcome buttons stay hidden until StopTimer or DownloadFailed reveals them.
            btnOpenFile.Visibility = Visibility.Hidden;
            btnSuccess.Visibility = Visibility.Hidden;
            btnFailed.Visibility = Visibility.Hidden;

            this.mViewModel.Cyclops.MemoryDownloadCompleted += new MemoryDownloadCompletedHandler(Cyclops_MemoryDownloadCompleted);
            DataContext = this.mViewModel;            
           }

        void Cyclops_MemoryDownloadCompleted()
        {
            StopTimer();
        }

        private void StopTimer()
        {
            mtimer.Stop();
            // Unhooking Tick as well as stopping the timer keeps a later tick from running
            // StopTimer a second time.
            mtimer.Tick -= TimerTick;
            // Whichever of completion and timeout comes first ends the page's wait, so a later
            // completion no longer reaches this page.
            this.mViewModel.Cyclops.MemoryDownloadCompleted -= Cyclops_MemoryDownloadCompleted;
            // Invoke runs DownloadCompleted on the page's dispatcher thread, whatever thread
            // raised the completion event, so the controls are changed on the thread that owns
            // them.
            this.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, new Action(DownloadCompleted));
        }

        private void StartTimer()
        {
            mtimer = new System.Windows.Threading.DispatcherTimer();
            mtimer.Interval = TimeSpan.FromSeconds(180);
            mtimer.Tick += TimerTick;
            mtimer.Start();
        }

        private void TimerTick(object sender, EventArgs e)
        {
            // Only this one timer has TimerTick attached, so sender is the same instance already
            // held in mtimer.
            mtimer = (System.Windows.Threading.DispatcherTimer)sender;
            StopTimer();
            // StopTimer has already run DownloadCompleted, so this hides the success and open-file
            // buttons again and shows the failure button. btnOK stays hidden from that earlier
            // call.
            DownloadFailed();            
        }

        private void DownloadFailed()
        {
            pbProgressCtrl.Visibility = Visibility.Hidden;
            tbDownloadStatus.Visibility = Visibility.Hidden;
            btnFailed.Visibility = Visibility.Visible;
            btnSuccess.Visibility = Visibility.Hidden;
            btnOpenFile.Visibility = Visibility.Hidden;
            tbDownloadProg.Visibility = Visibility.Hidden;            
        }

        private void DownloadCompleted()
        {
            pbProgressCtrl.Visibility = Visibility.Hidden;
            tbDownloadStatus.Visibility = Visibility.Hidden;
            btnOpenFile.Visibility = Visibility.Visible;
            btnSuccess.Visibility = Visibility.Visible;
            btnOK.Visibility = Visibility.Hidden;
            tbDownloadProg.Visibility = Visibility.Hidden;
        }


        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }


        private void btnOpenFile_Click(object sender, RoutedEventArgs e)
        {
            // The downloaded data is loaded before leaving, so the page the user returns to can
            // show it.
            mViewModel.LoadDownloadedData();
            // Two back entries are removed, so GoBack skips those two pages and lands on the page
            // before them.
            NavigationService.RemoveBackEntry();
            NavigationService.RemoveBackEntry();
            NavigationService.GoBack();   
        }

        private void btnSuccess_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.RemoveBackEntry();
            NavigationService.RemoveBackEntry();
            NavigationService.GoBack();
        }

        private void btnFailed_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

      
    }
}
