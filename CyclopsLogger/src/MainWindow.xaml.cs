/*
 * Builds the main window: sets transparency from the OS name, creates one CyclopsDevice that it
 * shares with a MyViewModel, runs a modal startup check that can flag the license as expired, then
 * shows SearchDevicesPage in the frame. The other handlers drive the title-bar buttons and drag
 * areas, open a help file in the selected language, and dispose the view model's device when the
 * window closes.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using CyclopsLogger;
namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
    {
        // A data structure representing a tree of the
        // Route and Location setting in data files.
        private MyViewModel viewModel;

        // The Cyclops device abstraction layer object.
        private CyclopsDevice m_Cyclops;

        /// <summary>
        /// InitializeComponent runs first so that _mainFrame exists before the constructor
        /// navigates it.
        /// </summary>
        public MainWindow()
        {
            InitializeComponent();

            // AllowsTransparency can only be changed before the window is first shown, so it is
            // set here. Any OS name that contains "XP" gets an opaque window.
            if (OSInfo.Name.Contains("XP"))
            {
                this.AllowsTransparency = false;
            }
            else
            {
                this.AllowsTransparency = true;
            }

            // Initialise the viewmodel and give it the devicemanager to hold

            m_Cyclops = new CyclopsDevice(false);
            // The view model and the first page share this one device. A new search replaces it
            // (and disposes it); Window_Closing disposes the view model's current device.
            viewModel = new MyViewModel(m_Cyclops);

            // The startup window is modal, so construction waits until it closes. Only a false
            // result marks the license expired; true or null leaves IsLicenseExpired unchanged.
            var licenseShow = new StartupWindow();
            var checkLicense = licenseShow.ShowDialog();
            if (checkLicense == false)
            {
                viewModel.IsLicenseExpired = true;
            }

            // Start the static page.
            _mainFrame.Navigate(new SearchDevicesPage(m_Cyclops, viewModel));            
        }
        /// <summary>
        /// A double-click only maximizes and never restores; btnNormalise_Click is the toggle. Any
        /// other press calls DragMove, which WPF allows only while the left button is down.
        /// </summary>
        private void TitleBarMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
                WindowState = WindowState.Maximized;
            else this.DragMove();
        }

        private void btnMinimize_Click(object sender, RoutedEventArgs e)
        {
            this.WindowState = WindowState.Minimized;
        }

        private void btnNormalise_Click(object sender, RoutedEventArgs e)
        {
            if (WindowState == WindowState.Maximized)
                WindowState = WindowState.Normal;
            else WindowState = WindowState.Maximized;
        }

        /// <summary>
        /// Shuts down the whole application, not just this window.
        /// </summary>
        private void btnClose_Click(object sender, RoutedEventArgs e)
        {
            App.Current.Shutdown();
        }

        private void btnHelp_Click(object sender, RoutedEventArgs e)
        {
            string filename = @"help\en\index.htm";
            // Maps the view model's language code to a help folder. For example, "fr" gives
            // help\fr\index.htm, and an unknown code or null falls through to the English file.
            switch (viewModel.SelectedLanguage)
            {
                case "de":
                    filename = @"help\de\index.htm";
                    break;
                case "en":
                    filename = @"help\en\index.htm";
                    break;
                case "br":
                    filename = @"help\br\index.htm";
                    break;
                case "cn":
                    filename = @"help\cn\index.htm";
                    break;
                case "fr":
                    filename = @"help\fr\index.htm";
                    break;
                case "it":
                    filename = @"help\it\index.htm";
                    break;
                case "jp":
                    filename = @"help\jp\index.htm";
                    break;
                case "kr":
                    filename = @"help\kr\index.htm";
                    break;
                case "ru":
                    filename = @"help\ru\index.htm";
                    break;
                case "es":
                    filename = @"help\es\index.htm";
                    break;
                default:
                    filename = @"help\en\index.htm";
                    break;
            }
            // The relative path resolves against the process's current directory and opens in the
            // shell's associated program. Any launch exception is caught and discarded.
            try {
                System.Diagnostics.Process.Start(filename);
            }
            catch (Exception) { }
            
        }

        /// <summary>
        /// Same drag-or-maximize behaviour as TitleBarMouseDown.
        /// </summary>
        private void Image_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
                WindowState = WindowState.Maximized;
            else this.DragMove();
        }

        /// <summary>
        /// Disposes the device the view model holds at close time. After a new search, that is no
        /// longer the one in m_Cyclops.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            viewModel.Cyclops.Dispose();
        }

        private void Image_MouseLeftButtonDown_1(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
                WindowState = WindowState.Maximized;
            else this.DragMove();
        }

        /// <summary>
        /// Opens a web address through the shell's default handler.
        /// </summary>
        private void Image_MouseLeftButtonDown_2(object sender, MouseButtonEventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.instrument-vendor.example");
        }

        /// <summary>
        /// Lets the frame area drag or maximize the window too.
        /// </summary>
        private void _mainFrame_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
                WindowState = WindowState.Maximized;
            else this.DragMove();
        }

        /// <summary>
        /// Same drag-or-maximize behaviour for this rectangle.
        /// </summary>
        private void Rectangle_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
                WindowState = WindowState.Maximized;
            else this.DragMove();
        }

    }
}
