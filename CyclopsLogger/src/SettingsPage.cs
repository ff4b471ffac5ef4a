/*
 * Lets the user edit logger settings on a separate copy, then commit them. The constructor copies
 * values from the main view model into a new SettingsPageViewModel, turns the stored unit mode
 * into one-per-unit flags, and sets the trigger combo box before binding that copy as DataContext.
 * btnOK_Click writes the copy back, sends emissivity and window settings to the device only when
 * they changed, saves the settings to file, and navigates back. btnExitSettings_Click navigates
 * back without copying anything, so edits made on the page are dropped.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

using System.Windows.Ink;
using System.Windows.Media.Animation;
using System.Windows.Resources;
using Telerik.Windows.Controls;
using System.Windows.Forms;

namespace CyclopsLogger
{
    public partial class SettingsPage : Page
    {
        MyViewModel m_MainViewModel;
        SettingsPageViewModel m_SettingsPageViewModel;
        MyViewModel m_ViewModel;
        /// <summary>
        /// May be null; the constructor and btnOK_Click both check before using it.
        /// </summary>
        CyclopsDevice m_Cyclops;

        public SettingsPage(MyViewModel vModel, CyclopsDevice cyclops)
        {
            InitializeComponent();
            m_MainViewModel = vModel;
            m_Cyclops = cyclops;
            m_SettingsPageViewModel = new SettingsPageViewModel();

            m_SettingsPageViewModel.FileLocation = m_MainViewModel.FileLocation;
            m_SettingsPageViewModel.SelectedTempUnitsMode = m_MainViewModel.SelectedTempUnitsMode;
            // Exactly one of the five unit flags is set true, matching the stored mode; if the
            // mode is none of these five, no flag is assigned here.
            if (m_SettingsPageViewModel.SelectedTempUnitsMode == TempUnitsMode.Celcius)
            {
                m_SettingsPageViewModel.TemperatureUnitsC = true;
                m_SettingsPageViewModel.TemperatureUnitsF = false;
                m_SettingsPageViewModel.TemperatureUnitsK = false;
                m_SettingsPageViewModel.TemperatureUnitsR = false;
                m_SettingsPageViewModel.TemperatureUnitsI = false;
            }
            else if (m_SettingsPageViewModel.SelectedTempUnitsMode == TempUnitsMode.Fahrenheit)
            {
                m_SettingsPageViewModel.TemperatureUnitsC = false;
                m_SettingsPageViewModel.TemperatureUnitsF = true;
                m_SettingsPageViewModel.TemperatureUnitsK = false;
                m_SettingsPageViewModel.TemperatureUnitsR = false;
                m_SettingsPageViewModel.TemperatureUnitsI = false;
            }
            else if (m_SettingsPageViewModel.SelectedTempUnitsMode == TempUnitsMode.Kelvin)
            {
                m_SettingsPageViewModel.TemperatureUnitsC = false;
                m_SettingsPageViewModel.TemperatureUnitsF = false;
                m_SettingsPageViewModel.TemperatureUnitsK = true;
                m_SettingsPageViewModel.TemperatureUnitsR = false;
                m_SettingsPageViewModel.TemperatureUnitsI = false;
            }
            else if (m_SettingsPageViewModel.SelectedTempUnitsMode == TempUnitsMode.Rankine)
            {
                m_SettingsPageViewModel.TemperatureUnitsC = false;
                m_SettingsPageViewModel.TemperatureUnitsF = false;
                m_SettingsPageViewModel.TemperatureUnitsK = false;
                m_SettingsPageViewModel.TemperatureUnitsR = true;
                m_SettingsPageViewModel.TemperatureUnitsI = false;
            }
            else if (m_SettingsPageViewModel.SelectedTempUnitsMode == TempUnitsMode.Instrument)
            {
                m_SettingsPageViewModel.TemperatureUnitsC = false;
                m_SettingsPageViewModel.TemperatureUnitsF = false;
                m_SettingsPageViewModel.TemperatureUnitsK = false;
                m_SettingsPageViewModel.TemperatureUnitsR = false;
                m_SettingsPageViewModel.TemperatureUnitsI = true;
            }


            m_SettingsPageViewModel.IsTimedModeEnabled = m_MainViewModel.IsTimedModeEnabled;
            m_SettingsPageViewModel.TimedModeInterval = m_MainViewModel.TimedModeInterval;
           
            m_SettingsPageViewModel.IsAutoSaveEnabled = m_MainViewModel.IsAutoSaveEnabled;
            // Only the matching format flag is assigned here; the other is left as the view model
            // has it.
            if (m_MainViewModel.IsSaveFormatXML == true)
            {
                m_SettingsPageViewModel.SaveXmlFormat = true; 
            }
            else
            {
                m_SettingsPageViewModel.SaveCsvFormat = true;
            }

            // The two panels are collapsed only when a device is present and is not L type; with
            // no device they stay visible.
            if (cyclops != null && cyclops.mCyclopsData.IsCyclopsLType == false)
            {
                spWindowFactor.Visibility = System.Windows.Visibility.Collapsed;
                spEmissivity.Visibility = System.Windows.Visibility.Collapsed;
            }

            m_SettingsPageViewModel.IsTriggerPressedDataSaved = m_MainViewModel.LoggerSettings.IsTriggerPressedDataSaved;

            m_SettingsPageViewModel.Emissivity = m_MainViewModel.CyclopsEmissivity;
            m_SettingsPageViewModel.WindowFactor = m_MainViewModel.CyclopsWindowCompensation;
            m_SettingsPageViewModel.IsWindowFactorEnabled = m_MainViewModel.CyclopsIsWindowCompEnabled;

            // Index 0 means trigger-pressed data is saved and index 1 means it is not;
            // RadComboBox_SelectionChanged applies the same mapping in reverse.
            if (m_SettingsPageViewModel.IsTriggerPressedDataSaved == true)
            {
                cbTriggerMode.SelectedIndex = 0;
            }
            else
            {
                cbTriggerMode.SelectedIndex = 1;
            }

            // Assigned after every value is copied, so the bindings read the populated values.
            this.DataContext = m_SettingsPageViewModel;


        }
        private void btnExitSettings_Click(object sender, RoutedEventArgs e)
        {

          
            // Nothing is written back to m_MainViewModel, so any changes made on this page are
            // lost.
            this.NavigationService.GoBack();
        }

       

        private void btnFileBrowse_Click(object sender, RoutedEventArgs e)
        {
            // FileLocation changes only when the user confirms with OK; cancelling the dialog
            // keeps the old path.
            FolderBrowserDialog dlg = new FolderBrowserDialog();
            dlg.ShowNewFolderButton = true;
            if (dlg.ShowDialog() == DialogResult.OK)
            {
                m_SettingsPageViewModel.FileLocation = dlg.SelectedPath;
            }
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {

            m_MainViewModel.FileLocation = m_SettingsPageViewModel.FileLocation;
            if (m_SettingsPageViewModel.TemperatureUnitsC == true)
            {
                m_MainViewModel.SelectedTempUnitsMode = TempUnitsMode.Celcius;
            }
            else if (m_SettingsPageViewModel.TemperatureUnitsF == true)
            {
                m_MainViewModel.SelectedTempUnitsMode = TempUnitsMode.Fahrenheit;
            }
            else if (m_SettingsPageViewModel.TemperatureUnitsK == true)
            {
                m_MainViewModel.SelectedTempUnitsMode = TempUnitsMode.Kelvin;
            }
            else if (m_SettingsPageViewModel.TemperatureUnitsR == true)
            {
                m_MainViewModel.SelectedTempUnitsMode = TempUnitsMode.Rankine;
            }
            else if (m_SettingsPageViewModel.TemperatureUnitsI == true)
            {
                m_MainViewModel.SelectedTempUnitsMode = TempUnitsMode.Instrument;
            }


            m_MainViewModel.TimedModeInterval = m_SettingsPageViewModel.TimedModeInterval;
            m_MainViewModel.IsTimedModeEnabled = m_SettingsPageViewModel.IsTimedModeEnabled;
            m_MainViewModel.IsAutoSaveEnabled = m_SettingsPageViewModel.IsAutoSaveEnabled;
            m_MainViewModel.IsAutoSaveEnabled = m_SettingsPageViewModel.IsAutoSaveEnabled;
            // Any state other than SaveXmlFormat being true, including CSV, stores the format as
            // not XML.
            if (m_SettingsPageViewModel.SaveXmlFormat == true)
            {
                m_MainViewModel.IsSaveFormatXML = true;
            }
            else
            {
                m_MainViewModel.IsSaveFormatXML = false;
            }

            m_MainViewModel.LoggerSettings.IsTriggerPressedDataSaved = m_SettingsPageViewModel.IsTriggerPressedDataSaved;

            // Records whether any of the three optical values differ, so the device is written
            // only when needed.
            bool bChanged = false;
            // Emissivity is rounded to two decimals before it is compared and stored as float, so
            // 0.954 becomes 0.95.
            double dVal = System.Math.Round(m_SettingsPageViewModel.Emissivity, 2);
            if (m_MainViewModel.CyclopsEmissivity != dVal)
            {
                m_MainViewModel.CyclopsEmissivity = (float)dVal;
                bChanged = true;
            }
            // The window factor is rounded to three decimals, so 0.9876 becomes 0.988.
            dVal = System.Math.Round(m_SettingsPageViewModel.WindowFactor, 3);
            if (m_MainViewModel.CyclopsWindowCompensation != dVal)
            {
                m_MainViewModel.CyclopsWindowCompensation = (float)dVal;
                bChanged = true;
            }
            if (m_MainViewModel.CyclopsIsWindowCompEnabled != m_SettingsPageViewModel.IsWindowFactorEnabled)
            {
                m_MainViewModel.CyclopsIsWindowCompEnabled = m_SettingsPageViewModel.IsWindowFactorEnabled;
                bChanged = true;
            }
            // All three values are sent together from the main view model, including any that did
            // not change.
            if (m_Cyclops != null && bChanged == true)
            {
                m_Cyclops.SetCyclopsEmissivityWindow(m_MainViewModel.CyclopsEmissivity, m_MainViewModel.CyclopsWindowCompensation, m_MainViewModel.CyclopsIsWindowCompEnabled);
            }


            // Settings are saved on every OK, whether or not the device was updated.
            m_MainViewModel.SaveSettingsToFile();
           

            this.NavigationService.GoBack();
            
        }

        private void CheckBox_Checked(object sender, RoutedEventArgs e)
        {

        }

        /// <summary>
        /// Index 0 maps to true and any higher index to false; with no selection the index is -1,
        /// which also gives true.
        /// </summary>
        private void RadComboBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (cbTriggerMode.SelectedIndex > 0)
            {
                m_SettingsPageViewModel.IsTriggerPressedDataSaved = false;
            }
            else
            {
                m_SettingsPageViewModel.IsTriggerPressedDataSaved = true;
            }
        }
    }
}
