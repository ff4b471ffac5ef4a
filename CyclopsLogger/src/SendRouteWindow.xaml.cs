/// <summary>
/// Window to enable the user to send the route to a Cyclops device.
/// </summary>

using System;
using System.Windows;
using System.Windows.Controls;
using System.Security;
using ThreadingComponent;
using System.Windows.Threading;
using CyclopsLogger.Properties;

namespace CyclopsLogger
{
    public partial class SendRouteWindow : Window
    {
        private Route route;

        /// <summary>
        /// Gets or sets whether slot 1 is selected
        /// </summary>
        public bool SelectedSlot1
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets whether slot 2 is selected
        /// </summary>
        public bool SelectedSlot2
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets whether slot 3 is selected
        /// </summary>
        public bool SelectedSlot3
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets whether slot 4 is selected
        /// </summary>
        public bool SelectedSlot4
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the slot number the route should be downloaded to
        /// </summary>
        public int SelectedSlotNumber
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the SendRouteWindow class
        /// </summary>
        public SendRouteWindow()
        {
            // Leaves DataContext unset, so the slot bindings never resolve and no slot starts
            // selected; SelectedSlotNumber stays 0 unless set elsewhere.
            this.InitializeComponent();
        }

        /// <summary>
        /// Initializes a new instance of the SendRouteWindow class
        /// </summary>
        public SendRouteWindow(Route route)
        {
            this.InitializeComponent();
            // Must be set before DataContext: these properties raise no change notification, so
            // the binding reads them only when the context is assigned.
            this.SelectedSlot1 = true;

            this.route = route;
            this.DataContext = this;
        }

        /// <summary>
        /// Event handler for when the send route button is clicked
        /// </summary>
        private void btnSendRoute_Click(object sender, RoutedEventArgs e)
        {
            btnSendRoute.Visibility = Visibility.Hidden;
            gridSlotSelection.Visibility = Visibility.Hidden;
            btnOK.Visibility = Visibility.Hidden;
            txtSelectLocation.Visibility = Visibility.Hidden;

            pbProgressCtrl.Visibility = Visibility.Visible;
            tbDownloadStatus.Visibility = Visibility.Visible;

            // Radio buttons in one group clear each other and write back through the two-way
            // bindings, so at most one flag is true; if none is, SelectedSlotNumber keeps its
            // previous value.
            if (SelectedSlot1)
                SelectedSlotNumber = 1;
            else if (SelectedSlot2)
                SelectedSlotNumber = 2;
            else if (SelectedSlot3)
                SelectedSlotNumber = 3;
            else if (SelectedSlot4)
                SelectedSlotNumber = 4;

            // Closes the dialog and makes ShowDialog return true; this throws if the window was
            // opened with Show rather than ShowDialog.
            this.DialogResult = true;
        }

        /// <summary>
        /// Event handler for when the OK button is clicked.
        /// </summary>
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }

        /// <summary>
        /// Starts the timer
        /// </summary>
        private void StartTimer()
        {
            DispatcherTimer myDispatcherTimer = new DispatcherTimer();
            myDispatcherTimer.Interval = TimeSpan.FromSeconds(4);
            myDispatcherTimer.Tick += new EventHandler(TimerTick);
            myDispatcherTimer.Start();
        }

        /// <summary>
        /// Timer tick event handler
        /// </summary>
        private void TimerTick(object sender, EventArgs e)
        {
            DispatcherTimer timer;
            timer = (DispatcherTimer)sender;
            // Stopping makes this a one-shot four-second delay and releases the dispatcher's hold
            // on the timer.
            timer.Stop();
            timer.Tick -= new EventHandler(TimerTick);
            pbProgressCtrl.Visibility = Visibility.Collapsed;
            btnSendSuccess.Visibility = Visibility.Visible;
            tbDownloadStatus.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Event handler for the on click event of the send success button.
        /// </summary>
        private void btnSendSuccess_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = true;
        }
    }
}
