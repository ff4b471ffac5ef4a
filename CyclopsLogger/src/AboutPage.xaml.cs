/*
 * Shows an About page bound to the shared view model. The constructor that takes the model fills
 * text blocks with the executable's product version, the build date from a resource string, and
 * the device calibration date with slashes added. Its buttons go back, open a license page, or
 * open a help file chosen by the view model's language code.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;
using System.Reflection;
using System.Diagnostics; 

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for AboutPage.xaml
    /// Extends page to allow for better navigation
    /// </summary>
    public partial class AboutPage : Page
    {
        /// <summary>
        /// Set only by the second constructor; the help handler reads the language from here.
        /// </summary>
        private MyViewModel m_ViewModel; 

        /// <summary>
        /// Builds the controls only, so no data context is set and the text blocks keep their
        /// markup values.
        /// </summary>
        public AboutPage()
        {
            InitializeComponent();
        }

        public AboutPage(MyViewModel m_ViewModel)
        { 
            InitializeComponent();
            this.m_ViewModel = m_ViewModel;

            this.DataContext = this.m_ViewModel;

            //Find the software version
            //Get the software version from the exe
            Assembly assembly = Assembly.GetExecutingAssembly();
            // Reads the version resource of the file the running assembly was loaded from.
            FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(assembly.Location);    
            string version = fileVersionInfo.ProductVersion;
            tbSoftwareVersion.Text = version;

            //Get just the date of build from the whole build date
            //Which also has the time of build
            string[] strSplit = Properties.Resources.BuildDate.Split(' ');
            // Keeps the text before the first space; a string with no space is shown whole.
            tbDate.Text = strSplit[0];

            //// What's the date of calibration from the Cyclops
            string strTemp = m_ViewModel.CyclopsCalibrationDate;
            // Removes each occurrence of the exact three-character sequence carriage return, line
            // feed, NUL; any other trailing characters stay.
            strTemp = strTemp.Replace("\r\n\0", "");

            // The second index counts the slash already added: "123456" becomes "12/3456" after
            // this line and "12/34/56" after the next.
            strTemp = strTemp.Insert(2, "/");
            strTemp = strTemp.Insert(5, "/");
            tbCalDate.Text = strTemp;

            btnLicense.Visibility = Visibility.Visible;
        }
        #region Event Handlers 
        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
           NavigationService.GoBack();
        }

        private void btnLicense_Click(object sender, RoutedEventArgs e)
        {
            // A new license page is pushed on the navigation history each time, so Back returns
            // here.
            NavigationService.Navigate(new LicensePage());
        }

        private void btnHelp_Click(object sender, RoutedEventArgs e)
        {
            string strHelp = "help\\en\\index.htm";

            // Maps the language code to a help folder; any code not listed, including null, falls
            // back to English.
            switch (m_ViewModel.SelectedLanguage)
            {
                case "de":
                    strHelp = "help\\de\\index.htm";
                    break;
                case "en":
                    strHelp = "help\\en\\index.htm";
                    break;
                case "br":
                    strHelp = "help\\br\\index.htm";
                    break;
                case "cn":
                    strHelp = "help\\cn\\index.htm";
                    break;
                case "fr":
                    strHelp = "help\\fr\\index.htm";
                    break;
                case "it":
                    strHelp = "help\\it\\index.htm";
                    break;
                case "jp":
                    strHelp = "help\\jp\\index.htm";
                    break;
                case "kr":
                    strHelp = "help\\kr\\index.htm";
                    break;
                case "ru":
                    strHelp = "help\\ru\\index.htm";
                    break;
                case "es":
                    strHelp = "help\\es\\index.htm";
                    break;
                default:
                    strHelp = "help\\en\\index.htm"; break;
            }

            try
            {  
                // Hands the relative path to the shell to open; any exception is caught and
                // dropped, so a failed start leaves the page as it was.
                Process.Start(strHelp);
            }
            catch (System.Exception )
            {  
            }
        }
        #endregion 
    }

}
