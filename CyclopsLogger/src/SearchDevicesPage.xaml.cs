using System;
using System.Timers;
using System.Threading;
using System.Windows.Media.Imaging;
using Microsoft.Win32;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for SearchDevicesPage.xaml
    /// </summary>
    /// 
    public partial class SearchDevicesPage : Page
    {
        Thread m_SearchThread;
        ManualResetEvent m_EventStopThread;
        Exception m_SearchError;
        MyViewModel m_ViewModel;
        CyclopsDevice m_Cyclops;

        public DelegateAddDevice m_DelegateAddDevice;
        public DelegateSetSearchInProg m_DelegateSetSearchInProgress;

        /// <summary>
        /// Discovery starts as soon as the page is constructed, before the language flag is set.
        /// </summary>
        public SearchDevicesPage(CyclopsDevice cyclops, MyViewModel vModel)
        {
            InitializeComponent();
            m_ViewModel = vModel;

            m_Cyclops = cyclops;
            
            DataContext = m_ViewModel;

            // The search thread cannot touch the controls, so it passes these delegates to
            // Dispatcher.BeginInvoke to run list and progress updates on the UI thread.
            m_DelegateAddDevice = new DelegateAddDevice(AddDevice);
            m_DelegateSetSearchInProgress = new DelegateSetSearchInProg(SetSearchInProgress);

            m_EventStopThread = new ManualResetEvent(false);

            StartThread();

            SetLanguageSelection(m_ViewModel.SelectedLanguage);
        }

        /// <summary>
        /// Codes come from the menu handlers, e.g. "br" for Português and "cn" for 中文. An unknown
        /// code falls back to "en", and that code is written back to the view model, so an
        /// unrecognised stored language becomes English.
        /// </summary>
        private void SetLanguageSelection(string language)
        {
            BitmapImage img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/GB.bmp"));
                                
            switch (language)
            {
                case "en":
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/GB.bmp"));
                    break;
                case "de":
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Germany.bmp"));               
                    break;
                case "br":      
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Brazil.bmp"));
                    break;
                case "cn":  
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/China.bmp"));
                    break;
                case "fr":
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/France.bmp"));
                    break;
                case "it":
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Italy.bmp"));
                    break;
                case "jp":  
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Japan.bmp"));
                    break;
                case "kr":  
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Korea.bmp"));
                    break;
                case "ru":
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Russia.bmp"));                   
                    break;
                case "es":
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/Spanish.bmp"));                    
                    break;
                default:
                    language = "en";
                    img = new BitmapImage(new System.Uri(@"pack://application:,,,/Images/Countries/GB.bmp"));             
                    break;

            }

            // The language menu shows the chosen flag instead of text.
            menuLanguage.Icon = new Image() { Source = img };
            m_ViewModel.SelectedLanguage = language;
        }

        #region Searching for device thread

        /// <summary>
        /// Runs on the UI thread through the dispatcher. If a search ends with an empty list
        /// outside simulation mode, a new search starts at once, so the progress indicator stays up
        /// and discovery repeats until a device is found. If Bluetooth discovery failed instead,
        /// its error is shown and no new search starts. A stopped search changes nothing here.
        /// </summary>
        private void SetSearchInProgress(bool isInProgress)
        {
            if (m_EventStopThread.WaitOne(0, true)) return;

            if (isInProgress)
            {
                progressIndicator.Visibility = Visibility.Visible;
                imgSearch.Visibility = Visibility.Hidden;
            }
            else
            {
                if (m_ViewModel.DeviceList.Count > 0)
                {
                    progressIndicator.Visibility = Visibility.Hidden;
                    imgSearch.Visibility = Visibility.Visible;
                }
                else if (m_SearchError != null)
                {
                    progressIndicator.Visibility = Visibility.Hidden;
                    imgSearch.Visibility = Visibility.Visible;
                    MessageBox.Show(m_SearchError.Message);
                }
                else
                {
                    if (!m_Cyclops.IsSimulationMode)
                    {
                        // auto restart if no devices found.
                        StartThread();
                    }
                }
            }
        }

        /// <summary>
        /// Clear device list in viewmodel.
        /// </summary>
        private void ClearDevices()
        {
            m_ViewModel.ClearDeviceList();
        }

        /// <summary>
        /// Add device to the viewmodel's device list.
        /// </summary>
        /// <param name="val"></param>
        private void AddDevice(String val)
        {
            // Entries from a search stopped by a selection or by simulation mode are dropped.
            if (m_EventStopThread.WaitOne(0, true)) return;
            m_ViewModel.AddDevice(val);
        }

        /// <summary>
        /// Start the thread that searches for devices.
        /// </summary>
        private void StartThread()
        {
            // Clears a stop request left by an earlier selection or by simulation mode, so the new
            // thread does not start already flagged to stop.
            m_EventStopThread.Reset();
            m_SearchError = null;
            m_SearchThread = new Thread(SearchThreadFunction);
            m_SearchThread.Name = "Search Thread";
            m_SearchThread.Start();
        }

        /// <summary>
        /// Do connectivity stuff on thread
        /// </summary>
        private void SearchThreadFunction()
        {
            // Set searching progress to true.
            Dispatcher.BeginInvoke(
                    m_DelegateSetSearchInProgress,
                    true);

            // Bluetooth and serial discovery each have their own try, so a Bluetooth failure still
            // lets the serial search run. A failure in either adds no entries, and a Bluetooth
            // failure is kept to be shown if the search finds nothing.
            try
            {
                // Discover Bluetooth Devices
                foreach (string lstrPair in m_Cyclops.DiscoverBTDevices())
                {
                    // Empty names from discovery are not listed.
                    if (lstrPair.Length > 0)
                    {
                        // BeginInvoke queues the entry without waiting for the UI thread, so a
                        // selection can wait for this thread. Entries still appear in the order
                        // discovery returns them.
                        Dispatcher.BeginInvoke(
                            m_DelegateAddDevice,
                            lstrPair);
                    }
                }
            }
            catch (Exception ex)
            {
                // Move to next.
                m_SearchError = ex;
            }

            // Search for Serial devices
            try
            {
                // Serial discovery yields at most one entry, and only a non-empty string is
                // listed.
                string serialDevice = m_Cyclops.DiscoverSerialDevices();
                if (serialDevice.Length > 0)
                {
                    Dispatcher.BeginInvoke(
                        m_DelegateAddDevice,
                        serialDevice);
                }
            }
            catch (Exception)
            {
                // Ignore, end.
            }

            // Check there has not been any request to close the thread.
            if (m_EventStopThread.WaitOne(0, true)) return;

            // Set searching progress to false.
            Dispatcher.BeginInvoke(
               m_DelegateSetSearchInProgress,
               false);
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// Event handler for when list selection changes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void listDevices_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // The list is a ListView, which derives from ListBox, so this cast succeeds for the
            // page's own list.
            ListBox lb = sender as ListBox;

            // SelectedIndex is -1 when nothing is selected, and that case is ignored.
            if (lb.SelectedIndex >= 0)
            {
                // Stop thread, and wait for the discovery under way to end before connecting on
                // the same device.
                m_EventStopThread.Set();
                m_SearchThread.Join();

                string lstrSelected = lb.SelectedItem.ToString();
                // Connect
                if (m_Cyclops.Connect(lstrSelected))
                {
                    // The configuration is read only after a successful connect. The navigation
                    // below happens either way, so the data page also opens when the connect
                    // returned false.
                    m_Cyclops.GetCyclopsConfiguration();
                }

                // Navigate on the navigation service created.
                NavigationService.Navigate(new DataPageLandscape(m_Cyclops, m_ViewModel));
            }
        }

        private void btnOpenFile_Click(object sender, RoutedEventArgs e)
        {
            OpenFileDialog openFileDialog1 = new OpenFileDialog();

            openFileDialog1.FileName = "Document"; // Default file name
            openFileDialog1.DefaultExt = ".csv"; // Default file extension
            // XML is the first filter, so the dialog opens filtered to XML files. DefaultExt is
            // only added when the user types a name without an extension.
            openFileDialog1.Filter = "XML Files|*.xml|CSV Files|*.csv"; // Filter files by extension
            openFileDialog1.Multiselect = false;
            openFileDialog1.InitialDirectory = m_ViewModel.FileLocation;

            // Show open file dialog box
            bool? result = openFileDialog1.ShowDialog();

            // Process open file dialog box results          
            if (result == true)
            {
                // Open document
                string filename = openFileDialog1.FileName;

                // The chosen path is stored in the view model before the data page is built from
                // it.
                m_ViewModel.FilePathAndName = filename;

                NavigationService.Navigate(new DataPageLandscape(filename, m_ViewModel));
            }
        }

        private void btnBTSettings_Click_1(object sender, RoutedEventArgs e)
        {
            m_Cyclops.ShowBluetoothSettingsDialog();
        }

        /// <summary>
        /// SetSearchInProgress checks IsSimulationMode before restarting a search that found
        /// nothing, so the mode is switched here before leaving the page.
        /// </summary>
        private void btnSimMode_Click(object sender, RoutedEventArgs e)
        {
            // Stop thread.
            m_EventStopThread.Set();
            // Switch to simulation mode
            m_Cyclops.SetSimulationMode();


            // Navigate on the navigation service created.
            NavigationService.Navigate(new DataPageLandscape(m_Cyclops, m_ViewModel));
            
        }

        private void btnSearch_Click(object sender, RoutedEventArgs e)
        {
            // A search already running, or its automatic restart, is left to finish instead of
            // starting a second one beside it. The list is emptied first so that a repeated
            // search does not show the same device twice.
            if (m_SearchThread.IsAlive) return;
            ClearDevices();
            StartThread();
        }

        private void English_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("en");
        }

        private void Brazil_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("br");
        }

        private void China_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("cn");
        }

        private void France_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("fr");
        }

        private void Germany_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("de");
        }

        private void Italy_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("it");
        }

        private void Japan_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("jp");
        }

        private void Korea_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("kr");
        }

        private void Russia_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("ru");
        }

        private void Spain_Click(object sender, RoutedEventArgs e)
        {
            SetLanguageSelection("es");
        }

        /// <summary>
        /// path is a manifest resource name, not a pack URI. GetManifestResourceStream returns null
        /// when no resource has that name.
        /// </summary>
        private System.Windows.Media.Imaging.BitmapImage LoadImageFromEmbeddedResources(string path)
        {
            var assembly = System.Reflection.Assembly.GetExecutingAssembly();
            System.IO.Stream imgStream = assembly.GetManifestResourceStream(path);

            System.Windows.Media.Imaging.BitmapImage imgSource = new System.Windows.Media.Imaging.BitmapImage();
            imgSource.BeginInit();
            imgSource.StreamSource = imgStream;
            imgSource.EndInit();

            return imgSource;
        }

        private void Rectangle_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            // Double-click maximises the window. A single press drags it, and DragMove needs the
            // left button down, which this handler guarantees.
            if (e.ClickCount == 2)
            {
                App.Current.MainWindow.WindowState = WindowState.Maximized;
            }
            else
            {
                App.Current.MainWindow.DragMove();
            }
        }

        #endregion       
    }

    #region Device Mode to Icon File Name Converter

    /// <summary>
    /// If the value of a string is "Bluetooth" then the icon of a Bluetooth should be displayed.
    /// </summary>
    public class DeviceModeToIconFilenameConverter : System.Windows.Data.IValueConverter
    {
        /// <summary>
        /// Convert a String into a different type of object.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns>Returns the string of the URI of the icon image</returns>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Any string containing "Bluetooth" gets the Bluetooth icon. Every other entry, serial
            // ones included, gets the USB icon. A null value throws at Contains.
            string mode = (string)value;

            // If the value of the string is Bluetooth, then return Bluetooth icon, else USB icon.
            if (mode.Contains("Bluetooth"))
                return "Images/BluetoothIcon.png";
            return "Images/USBIcon.png";
        }

        /// <summary>
        /// Not supported, not needed.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetType"></param>
        /// <param name="parameter"></param>
        /// <param name="culture"></param>
        /// <returns></returns>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
    #endregion
}
