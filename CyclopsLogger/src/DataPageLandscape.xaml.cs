/*
 * Shows readings either live from a CyclopsDevice or loaded from a file, and plots each
 * measurement's max, current, mean and min values as four chart series. Device readings arrive
 * through NewDataEvent and are run on the page's dispatcher in AddValue, which passes them to the
 * view model and then either appends one chart point or rebuilds the whole chart. Changes to view
 * model properties show or hide series, switch the X axis between index and time, and relabel the
 * Y axis. Both working constructors call InitialisePage before InitialiseChart, because the chart
 * reads the view model and the timers that InitialisePage sets up. The buttons navigate to other
 * pages, several of them only when the licence has not expired, and clearing data also empties the
 * series and resets the point counter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Windows.Media;
using System.Windows.Threading;
using System.ComponentModel;
using GraphControls;
using System.IO;
using System.Windows.Input;
using System.Windows.Markup;


namespace CyclopsLogger
{
    public partial class DataPageLandscape : Page
    {
        /// <summary>
        /// Builds only the XAML; the view model, timers and series stay unset, so nothing else on
        /// the page is ready after this constructor.
        /// </summary>
        public DataPageLandscape()
        {

            InitializeComponent();

        }


        #region Instance Variables

        /// <summary>
        /// Source of live readings; it stays null when the page is built from a file, which is why
        /// the trigger handlers check it first.
        /// </summary>
        CyclopsDevice m_Cyclops;
        MyViewModel m_ViewModel;
        /// <summary>
        /// Passed to Dispatcher.Invoke by m_Cyclops_NewData so that AddValue runs on the page's
        /// thread.
        /// </summary>
        public DelegateAddValue m_DelegateAddValue;

        /// <summary>
        /// Kept in a fixed order: max, current, mean, min. UpdateChart and SetChartMode remove and
        /// re-add them in that order.
        /// </summary>
        GraphDataSeries series1, series2, series3, series4, timeSeries;

        /// <summary>
        /// X coordinate of the next point; after each AddChartPoint it equals the number of points
        /// in series1, and it is set back to 0 whenever the series are cleared.
        /// </summary>
        int m_ChartNumPoints;
        /// <summary>
        /// Copy of the view model's ChartTimedModeEnabled, refreshed when that property changes.
        /// </summary>
        bool mChartTimedMode;

        /// <summary>
        /// While the trigger button is held, this repeats the remote trigger every second.
        /// </summary>
        DispatcherTimer mTriggerTimer;
        /// <summary>
        /// One-shot timer that ends the "connecting" display; its interval depends on the
        /// connection type.
        /// </summary>
        DispatcherTimer mStartupTimer;

        #endregion

        #region Constructor

        public DataPageLandscape(CyclopsDevice cyclops, MyViewModel viewModel)
        {
            m_ViewModel = viewModel;

            // Maps the view model's two-letter code to an XmlLanguage, which sets the culture used
            // for formatting in bindings; any code not listed falls back to en-gb.
            switch (m_ViewModel.SelectedLanguage)
            {
                case "en":
                    this.Language = XmlLanguage.GetLanguage("en-gb");
                    break;

                case "de":
                    this.Language = XmlLanguage.GetLanguage("de-de");
                    break;

                case "br":
                    this.Language = XmlLanguage.GetLanguage("pt-br");
                    break;

                case "cn":
                    this.Language = XmlLanguage.GetLanguage("zh-cn");
                    break;

                case "fr":
                    this.Language = XmlLanguage.GetLanguage("fr-fr");
                    break;

                case "it":
                    this.Language = XmlLanguage.GetLanguage("it-it");
                    break;

                case "jp":
                    this.Language = XmlLanguage.GetLanguage("ja");
                    break;

                case "kr":
                    this.Language = XmlLanguage.GetLanguage("ko-kr");
                    break;


                case "ru":
                    this.Language = XmlLanguage.GetLanguage("ru-ru");
                    break;

                case "es":
                    this.Language = XmlLanguage.GetLanguage("es-es");
                    break;

                default:
                    this.Language = XmlLanguage.GetLanguage("en-gb");
                    break;

            }

            // Must come before ShowConnecting, because it loads the XAML controls and creates
            // mStartupTimer.
            InitialisePage();

            m_Cyclops = cyclops;
            // From here on, every device reading reaches m_Cyclops_NewData.
            m_Cyclops.NewDataEvent += m_Cyclops_NewData;
            m_DelegateAddValue = new DelegateAddValue(AddValue);

            // Runs before ShowConnecting so the series exist before any reading can be plotted.
            InitialiseChart();
            ShowConnecting();
        }



        /// <summary>
        /// Stops itself on its first tick, so the progress display is hidden exactly once per
        /// ShowConnecting.
        /// </summary>
        void mStartupTimer_Tick(object sender, EventArgs e)
        {
            tbCyclopsType.Visibility = Visibility.Visible;
            pbProgressCtrl.Visibility = Visibility.Collapsed;
            tbProgressText.Visibility = Visibility.Collapsed;
            mStartupTimer.Stop();
        }
       

        /// <summary>
        /// Hides the device type and shows the progress bar and text, then starts the one-shot
        /// timer: 15 s for BLE connections, 5 s for any other type.
        /// </summary>
        void ShowConnecting()
        {

            tbCyclopsType.Visibility = Visibility.Collapsed;
            pbProgressCtrl.Visibility = Visibility.Visible;
            tbProgressText.Visibility = Visibility.Visible;
            if (m_Cyclops.mCyclopsData.ConnectionType == CyclopsDevice.ConnectionTypes.BLE)
                mStartupTimer.Interval = TimeSpan.FromSeconds(15); // Time to allow CYCLOPS/IR4 to initiliase
            else
                mStartupTimer.Interval = TimeSpan.FromSeconds(5);
            mStartupTimer.Start();
        }


        /// <summary>
        /// Sends one remote trigger per tick; the timer runs only between the trigger button's
        /// press and release.
        /// </summary>
        void mTriggerTimer_Tick(object sender, EventArgs e)
        {
            if (m_Cyclops != null)
            {
                m_Cyclops.RemoteTrigger();
            }

        }

        /// <summary>
        /// File-viewing constructor with no device: m_Cyclops stays null and no timer is started.
        /// </summary>
        public DataPageLandscape(string filePath, MyViewModel viewModel)
        {
            m_ViewModel = viewModel;

            InitialisePage();

            // Runs before the series exist; if ReadStoredDataEvent fires here, UpdateChart sees
            // that series1 is null and does nothing. InitialiseChart then plots the loaded data.
            m_ViewModel.ReadValuesFromFile(filePath);

            tbCyclopsType.Visibility = Visibility.Visible;
            pbProgressCtrl.Visibility = Visibility.Collapsed;
            tbProgressText.Visibility = Visibility.Collapsed;

            InitialiseChart();
        }


        #endregion


        #region Graph Control



        /// <summary>
        /// Creates the four series with their colours and names, adds them to the graph, applies
        /// the view model's time mode and Y units, then fills them from MeasurementList through
        /// UpdateChart.
        /// </summary>
        void InitialiseChart()
        {
            series1 = new GraphDataSeries();
            series2 = new GraphDataSeries();
            series3 = new GraphDataSeries();
            series4 = new GraphDataSeries();

            series1.LineBrush = Brushes.Red;
            series2.LineBrush = Brushes.White;
            series3.LineBrush = Brushes.Green;
            series4.LineBrush = Brushes.Blue;

            // Yellow markers are used while the chart has 20 points or fewer; AddChartPoint
            // switches them to the line colours after that.
            series1.MarkerBrush = Brushes.Yellow;
            series2.MarkerBrush = Brushes.Yellow;
            series3.MarkerBrush = Brushes.Yellow;
            series4.MarkerBrush = Brushes.Yellow;

            series1.SeriesName = "Max";
            series2.SeriesName = "Current";
            series3.SeriesName = "Mean";
            series4.SeriesName = "Min";

            series1.LineThickness = 2;
            series2.LineThickness = 2;
            series3.LineThickness = 2;
            series4.LineThickness = 2;

            graphControl.GraphData.Add(series1);
            graphControl.GraphData.Add(series2);
            graphControl.GraphData.Add(series3);
            graphControl.GraphData.Add(series4);

            graphControl.AutoScale = true;
            m_ChartNumPoints = 0;

            mChartTimedMode = m_ViewModel.ChartTimedModeEnabled;

            // Placeholder label; SetChartMode sets the final X label from the time mode straight
            // after.
            SetGraphXAxisLabel("#");
            SetGraphYAxisLabel(m_ViewModel.Units);

            SetChartMode(mChartTimedMode);
          

            UpdateChart();

        }

        void SetGraphXAxisLabel(string label)
        {
            graphControl.SetXAxisLabel(label);

        }

        void SetGraphYAxisLabel(string label)
        {
            graphControl.SetYAxisLabel(label);

        }

        #endregion


        #region Instance methods

        /// <summary>
        /// Shared setup for both constructors: loads the XAML, zeroes the displayed readouts, binds
        /// the view model, subscribes to its events and creates both timers without intervals.
        /// </summary>
        void InitialisePage()
        {

            InitializeComponent();

            m_ViewModel.CurrentValue = 0;
            m_ViewModel.MeanValue = 0;
            m_ViewModel.MinValue = 0;
            m_ViewModel.MaxValue = 0;




            this.DataContext = m_ViewModel;
            // The view model is shared with other pages, and this subscription is never removed,
            // so the handler can still run after navigating away.
            m_ViewModel.PropertyChanged += viewModel_PropertyChanged;
            m_ViewModel.ReadStoredDataEvent += m_ViewModel_ReadStoredDataEvent;

            mTriggerTimer = new DispatcherTimer();
            mTriggerTimer.Tick += mTriggerTimer_Tick;

            mStartupTimer = new DispatcherTimer();
            mStartupTimer.Tick += mStartupTimer_Tick;

        }

        /// <summary>
        /// The view model raises this after it reads stored data; the chart is rebuilt from the new
        /// MeasurementList.
        /// </summary>
        void m_ViewModel_ReadStoredDataEvent()
        {
            UpdateChart();

        }


        void viewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Changes raised on the device's receive thread are handled on the page's UI thread.
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.Invoke(new PropertyChangedEventHandler(viewModel_PropertyChanged), sender, e);
                return;
            }

            switch (e.PropertyName)
            {
                // A change to the list alone does not redraw; redraws happen through AddValue,
                // UpdateChart and ReadStoredDataEvent.
                case "MeasurementList":
                    break;

                // Each trend flag shows or hides only its own series; no data is removed.
                case "MaxTrendEnabled":
                    series1.Visible = m_ViewModel.MaxTrendEnabled;
                    break;

                case "CurrentTrendEnabled":
                    series2.Visible = m_ViewModel.CurrentTrendEnabled;
                    break;

                case "MeanTrendEnabled":
                    series3.Visible = m_ViewModel.MeanTrendEnabled;
                    break;

                case "MinTrendEnabled":
                    series4.Visible = m_ViewModel.MinTrendEnabled;
                    break;


                case "ChartTimedModeEnabled":
                    mChartTimedMode = m_ViewModel.ChartTimedModeEnabled;
                    SetChartMode(mChartTimedMode);
                    break;

                case "Units":
                    SetGraphYAxisLabel(m_ViewModel.Units);
                    break;

                // Besides relabelling the axis, this rebuilds every point from MeasurementList so
                // that the plotted values are read again.
                case "SelectedTempUnitsMode":
                    SetGraphYAxisLabel(m_ViewModel.Units);
                    UpdateChart();
                    break;


            }

        }


        /// <summary>
        /// The parameter hides the field of the same name; this method reads only the argument.
        /// </summary>
        void SetChartMode(bool mChartTimedMode)
        {
            if (mChartTimedMode == true)
            {
                SetGraphXAxisLabel("Time");
                graphControl.TimeMode = true;
            }
            else
            {
                SetGraphXAxisLabel("#");
                graphControl.TimeMode = false;
            }

            // Ensures that series are on top
            graphControl.GraphData.Remove(series1);
            graphControl.GraphData.Remove(series2);
            graphControl.GraphData.Remove(series3);
            graphControl.GraphData.Remove(series4);
            graphControl.GraphData.Add(series1);
            graphControl.GraphData.Add(series2);
            graphControl.GraphData.Add(series3);
            graphControl.GraphData.Add(series4);

        }


        void Timer_Tick(object sender, EventArgs e)
        {


        }


        /// <summary>
        /// Rebuilds the chart from scratch: removes and empties all four series, resets the
        /// counter, re-adds them, then plots every measurement. The series1 check covers calls made
        /// before InitialiseChart.
        /// </summary>
        void UpdateChart()
        {

            if (series1 != null)
            {
                graphControl.GraphData.Remove(series1);
                graphControl.GraphData.Remove(series2);
                graphControl.GraphData.Remove(series3);
                graphControl.GraphData.Remove(series4);

                series1.SeriesData.Clear();
                series2.SeriesData.Clear();
                series3.SeriesData.Clear();
                series4.SeriesData.Clear();

                m_ChartNumPoints = 0;

                graphControl.GraphData.Add(series1);
                graphControl.GraphData.Add(series2);
                graphControl.GraphData.Add(series3);
                graphControl.GraphData.Add(series4);


                // When the list is null the series have already been re-added, so the chart stays
                // empty rather than stale.
                if (m_ViewModel.MeasurementList == null) return;

                int i = 0;
                foreach (Measurement measurement in m_ViewModel.MeasurementList)
                {
                    // Walks the list from its last element to its first, so the last stored
                    // measurement gets x = 0. Example: with Count 3, i = 0,1,2 gives indexes
                    // 2,1,0.
                    int index = m_ViewModel.MeasurementList.Count - 1 - i++;
                    AddChartPoint(m_ViewModel.MeasurementList[index]);
                }

            }

        }


        #endregion


        #region CyclopsEvents

        /// <summary>
        /// Invoke is synchronous, so the thread raising the event waits until AddValue has finished
        /// on the UI thread.
        /// </summary>
        void m_Cyclops_NewData(object sender, CyclopsMeasurement Temperature)
        {
            Dispatcher.Invoke(m_DelegateAddValue, Temperature);

        }




        /// <summary>
        /// Readings are ignored while a download is in progress. The view model's response decides
        /// the chart update: Completed appends the new current measurement, ReplacedLast rebuilds
        /// the chart because an already plotted point changed, and any other response plots
        /// nothing.
        /// </summary>
        void AddValue(CyclopsMeasurement val)
        {

            if (m_Cyclops.DownloadInProgress == true) return;

            int res = m_ViewModel.AddValue(val);

            if (res == (int)MyViewModel.NewMeasurementResponse.Completed)
            {
                AddChartPoint(m_ViewModel.CurrentMeasurement);
            }

            if (res == (int)MyViewModel.NewMeasurementResponse.ReplacedLast)
            {
                UpdateChart();
            }

        }

        #endregion 		

        #region Chart control

        /// <summary>
        /// Adds one point to each series, all at the same x and timestamp, so the four series stay
        /// the same length.
        /// </summary>
        void AddChartPoint(Measurement measurement)
        {
            double x = m_ChartNumPoints;

            series1.SeriesData.Add(new GraphDataPoint(x, measurement.MaxValue, measurement.TimeStamp));
            series2.SeriesData.Add(new GraphDataPoint(x, measurement.CurrentValue, measurement.TimeStamp));
            series3.SeriesData.Add(new GraphDataPoint(x, measurement.MeanValue, measurement.TimeStamp));
            series4.SeriesData.Add(new GraphDataPoint(x, measurement.MinValue, measurement.TimeStamp));

            // Taking the count from series1 keeps the next x equal to the number of points, e.g.
            // after the 3rd point x is 2 and the counter becomes 3.
            m_ChartNumPoints = series1.SeriesData.Count();

            // The time window runs from the first point's timestamp to the latest one; e.g. points
            // at 0 s and 10 s give an end time of 10 s and a span of 10 s.
            this.graphControl.GraphEndTime = series1.SeriesData.Last().PointTime;
            this.graphControl.GraphTimeSpan = this.graphControl.GraphEndTime - series1.SeriesData.First().PointTime;

            // From the 21st point on, markers take their line's colour; at 20 or fewer they are
            // yellow.
            if (m_ChartNumPoints > 20)
            {
                series1.MarkerBrush = Brushes.Red;
                series2.MarkerBrush = Brushes.White;
                series3.MarkerBrush = Brushes.Green;
                series4.MarkerBrush = Brushes.Blue;


            }
            else
            {
                series1.MarkerBrush = Brushes.Yellow;
                series2.MarkerBrush = Brushes.Yellow;
                series3.MarkerBrush = Brushes.Yellow;
                series4.MarkerBrush = Brushes.Yellow;

            }


        }



        #endregion

        #region Event Handlers

        /// <summary>
        /// Stores the chosen path in the view model before reading the file from it; cancelling the
        /// dialog changes nothing.
        /// </summary>
        void btnOpenFile_Click(object sender, RoutedEventArgs e)
        {
            // Configure open file dialog box
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            dlg.FileName = "Document"; // Default file name
            dlg.DefaultExt = ".csv"; // Default file extension
            // XML is listed first, so the dialog opens with the XML filter selected even though
            // the default extension is .csv.
            dlg.Filter = "XML Files|*.xml|CSV Files|*.csv"; // Filter files by extension
            dlg.Multiselect = false; // Don't allow multiple files to be selected


            // Show open file dialog box
            bool? result = dlg.ShowDialog();

            // Process open file dialog box results 
            if (result == true)
            {

                // Open document 
                string filename = dlg.FileName;
                m_ViewModel.CurrentFilePathName = filename;


                m_ViewModel.ReadValuesFromFile(filename);


            }

        }

        /// <summary>
        /// Settings opens only if the licence has not expired; otherwise the expiry notice is
        /// shown.
        /// </summary>
        void btnSettings_Click(object sender, RoutedEventArgs e)
        {
            if (m_ViewModel.IsLicenseExpired == true)
            {
                NavigationService.Navigate(new LicenseExpiredNotice());

            }
            else
            {
                NavigationService.Navigate(new SettingsPage(m_ViewModel, m_Cyclops));
            }


        }



        /// <summary>
        /// Asks for confirmation only when auto-save is off; with auto-save on, res stays true and
        /// the data is cleared straight away. After clearing, a new data file is created, the
        /// series are emptied and the readouts are zeroed.
        /// </summary>
        void btnRestart_Click(object sender, RoutedEventArgs e)
        {
            Nullable<bool> res = true;

            if (m_ViewModel.IsAutoSaveEnabled == false)
            {
                var confirmWindow = new ConfirmDeleteRoute();
                res = confirmWindow.ShowDialog();
            }

            if (res.Value == true)
            {

                m_ViewModel.ClearData();
                m_ViewModel.CreateNewDataFile();
                series1.SeriesData.Clear();
                series2.SeriesData.Clear();
                series3.SeriesData.Clear();
                series4.SeriesData.Clear();

                m_ChartNumPoints = 0;

                m_ViewModel.CurrentValue = 0;
                m_ViewModel.MeanValue = 0;
                m_ViewModel.MinValue = 0;
                m_ViewModel.MaxValue = 0;

            }
        }



        /// <summary>
        /// Asks for confirmation only when there are measurements; an empty or null list goes
        /// straight on. It then clears the data and series, starts a new search in the view model,
        /// and opens the search page with the view model's device rather than m_Cyclops.
        /// </summary>
        void btnSearch_Click(object sender, RoutedEventArgs e)
        {
            Nullable<bool> res = true;

            if (m_ViewModel.MeasurementList != null)
            {

                if (m_ViewModel.MeasurementList.Count > 0)
                {
                    var confirmWindow = new ConfirmDeleteRoute();
                    res = confirmWindow.ShowDialog();

                }


            }
            else
                res = true;

            if (res.Value == true)
            {

                m_ViewModel.ClearData();
                m_ViewModel.CreateNewDataFile();
                series1.SeriesData.Clear();
                series2.SeriesData.Clear();
                series3.SeriesData.Clear();
                series4.SeriesData.Clear();
                m_ChartNumPoints = 0;

                m_ViewModel.InitialiseNewSearch();

                NavigationService.Navigate(new SearchDevicesPage(m_ViewModel.Cyclops, m_ViewModel));


            }




        }

        void btnRoute_Click(object sender, RoutedEventArgs e)
        {
            if (m_ViewModel.IsLicenseExpired == true)
            {
                NavigationService.Navigate(new LicenseExpiredNotice());

            }
            else
            {
                // Passes the view model's device, not this page's m_Cyclops.
                NavigationService.Navigate(new RouteMgrPlusPage(m_ViewModel.Cyclops,m_ViewModel));
            }

        }

        /// <summary>
        /// Each row's delete button carries its Measurement in CommandParameter. After
        /// confirmation, that measurement is removed and the chart is rebuilt so the x positions
        /// close up.
        /// </summary>
        void btnDeleteData(object sender, RoutedEventArgs e)
        {


            var b = sender as System.Windows.Controls.Button;
            var param = b.CommandParameter as Measurement;

            var confirmWindow = new ConfirmDeleteRoute();
            bool? res = confirmWindow.ShowDialog();

            if (res.Value == true)
            {
                m_ViewModel.DeleteMeasurement(param);
                UpdateChart();
            }


        }




        /// <summary>
        /// Opens Explorer with the current data file selected, but only if the file exists on disk.
        /// </summary>
        private void tbFileName_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            if (System.IO.File.Exists(m_ViewModel.FilePathAndName))
                System.Diagnostics.Process.Start("explorer.exe", "/select, \"" + m_ViewModel.FilePathAndName + "\"");
        }



        void btnSave_Click(object sender, RoutedEventArgs e)
        {

            if (m_ViewModel.IsLicenseExpired == true)
            {
                NavigationService.Navigate(new LicenseExpiredNotice());

            }
            else
            {
                // Offers a generated file name; data is saved only if the dialog is confirmed, to
                // the path it returns, or to a new file in the format of its XML or CSV button.
                ConfirmSaveWindow win = new ConfirmSaveWindow(m_ViewModel.CreateNewFileName());
                if (win.ShowDialog() == true)
                {
                    if (win.SaveXML || win.SaveCSV)
                        m_ViewModel.SaveCurrentDataToFile(win.SaveXML);
                    else
                        m_ViewModel.SaveCurrentDataToFile(win.Path);
                }
            }


        }

        void btnBgndCorr_Click(object sender, RoutedEventArgs e)
        {
            if (m_ViewModel.IsLicenseExpired == true)
            {
                NavigationService.Navigate(new LicenseExpiredNotice());

            }
            else
            {
                NavigationService.Navigate(new BackgroundCorrPage(m_ViewModel));
            }


        }




        /// <summary>
        /// Unlike the licence-checked buttons, this navigates without a check.
        /// </summary>
        void btnTimedLogging_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new TimedLoggingPage(m_ViewModel));

        }


        void btnInfo_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new AboutPage(m_ViewModel));
        }


        void btnTigger_Click(object sender, RoutedEventArgs e)
        {


        }

        private void btnChartSettings_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.Navigate(new ChartSettingsPage(m_ViewModel));

        }


        private void btnDownload_Click(object sender, RoutedEventArgs e)
        {
            if (m_ViewModel.IsLicenseExpired == true)
            {
                NavigationService.Navigate(new LicenseExpiredNotice());

            }
            else
            {
                NavigationService.Navigate(new DownloadDataPage(m_ViewModel));
            }

        }



        /// <summary>
        /// Sends a single remote trigger without starting the repeat timer.
        /// </summary>
        private void btnTigger_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {

            if (m_Cyclops != null)
            {
                m_Cyclops.RemoteTrigger();
            }

        }

        private void btnTigger_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
        }

        private void btnTigger_MouseDown(object sender, MouseButtonEventArgs e)
        {

        }





        /// <summary>
        /// A press sends one trigger at once and then one every 1000 ms through mTriggerTimer until
        /// the release handler stops it.
        /// </summary>
        private void btnTigger_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (m_Cyclops != null)
            {
                m_Cyclops.RemoteTrigger();
            }

            mTriggerTimer.Interval = TimeSpan.FromMilliseconds(1000);
            mTriggerTimer.Start();

        }



        /// <summary>
        /// Ends the repeated triggering started on press.
        /// </summary>
        private void btnTigger_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            mTriggerTimer.Stop();

        }

        #endregion







        /// <summary>
        /// A double click maximises the main window; a single click starts dragging it, which
        /// DragMove allows only while the left button is down.
        /// </summary>
        private void Rectangle_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ClickCount == 2)
            {
                Application.Current.MainWindow.WindowState = WindowState.Maximized;
            }
            else

                Application.Current.MainWindow.DragMove();
        }
    }
}
