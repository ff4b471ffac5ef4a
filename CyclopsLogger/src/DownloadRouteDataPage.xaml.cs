/*
 * Fills a page with up to nine route slots taken from the view model and lets the user choose
 * which ones to download. The constructor that takes a view model walks the nine slots in order. A
 * slot whose ID contains the marker string of repeated 'ÿ' characters has its row hidden and its
 * checkbox disabled. Any other slot gets its name and location count from a matching entry in
 * RouteList, and its raw ID is rebuilt into a label with slashes, a space and a colon. The button
 * handlers either start the download and move to a progress page that shares the same view model,
 * store a chosen output folder, or navigate back.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace CyclopsLogger
{
    public partial class DownloadRouteDataPage : System.Windows.Controls.Page
    {
        /// <summary>
        /// Shared with the progress page and used by every button handler. It stays null when the
        /// parameterless constructor is used.
        /// </summary>
        private MyViewModel mViewModel;
        /// <summary>
        /// Each mRouteIDn holds the formatted ID of slot n once the constructor has run. It keeps
        /// its initial text when that slot is empty or its ID has 12 characters or fewer.
        /// </summary>
        private string mRouteID1 = "01/01/01 00:00 0001";
        private string mRouteID2 = "01/01/01 00:00 0002";
        private string mRouteID3 = "01/01/01 00:00 0003";
        private string mRouteID4 = "01/01/01 00:00 0004";
        private string mRouteID5 = "01/01/01 00:00 0004";
        private string mRouteID6 = "01/01/01 00:00 0004";
        private string mRouteID7 = "01/01/01 00:00 0004";
        private string mRouteID8 = "01/01/01 00:00 0004";
        private string mRouteID9 = "01/01/01 00:00 0004";

        /// <summary>
        /// Only loads the XAML. No view model is stored, no DataContext is set, and the nine slots
        /// keep their XAML state.
        /// </summary>
        public DownloadRouteDataPage()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Needs a non-null view model whose nine CyclopsRouteID properties are non-null, because
        /// each one is read with Contains and Length right away. The DataContext is set before the
        /// slots are touched, so XAML bindings resolve against the same object this code reads.
        /// </summary>
        public DownloadRouteDataPage(MyViewModel mViewModel)
        {
            this.InitializeComponent();

            this.mViewModel = mViewModel;
            this.DataContext = mViewModel;

            // A slot counts as empty when its ID contains this marker anywhere. The check runs
            // first, so no lookup or formatting is tried on an empty slot.
            if(mViewModel.CyclopsRouteID1.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                // Hidden, unlike Collapsed, keeps the row's layout space, so the rows of the other
                // slots do not shift.
                this.tbRouteID1.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute1.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName1.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute1Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations1.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute1CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                // The checkbox is disabled rather than hidden, so it stays visible.
                // btnDownloadRoutes_Click still reads its IsChecked.
                this.cbRoute1Selected.IsEnabled = false;
            }
            else
            {
                // The lookup matches by substring, so the ID may carry extra characters around the
                // route's UidString.
                Route r1 = GetRouteFromID(mViewModel.CyclopsRouteID1);
                if (r1 != null)
                {
                    this.tbRouteName1.Text = r1.Name;
                    // D3 pads the count to at least three digits: 7 becomes "007", while 1234
                    // stays "1234".
                    this.tbRouteLocations1.Text = r1.NoLocations.ToString("D3");
                }
                else
                {
                    // A "?" in both fields means no route in RouteList has a UidString inside this
                    // ID. The slot stays selectable anyway.
                    this.tbRouteName1.Text = "?";
                    this.tbRouteLocations1.Text = "?";
                }
                // IDs of 12 characters or fewer skip formatting, so tbRouteID1 keeps whatever text
                // the XAML gave it.
                if(mViewModel.CyclopsRouteID1.Length > 12)
                {

                    mRouteID1 = mViewModel.CyclopsRouteID1;
                    // Each Insert index counts the characters added by the earlier inserts.
                    // Tracing the 14-character ID "AABBCCCCDDEEFF" through the five inserts gives
                    // "AA/BBCCCCDDEEFF", then "AA/BB/CCCCDDEEFF", then "AA/BB/CCCC DDEEFF", then
                    // "AA/BB/CCCC DD:EEFF", and finally "AA/BB/CCCC DD:EE FF".
                    mRouteID1 = mRouteID1.Insert(2, "/");
                    mRouteID1 = mRouteID1.Insert(5, "/");
                    mRouteID1 = mRouteID1.Insert(10, " ");
                    mRouteID1 = mRouteID1.Insert(13, ":");
                    mRouteID1 = mRouteID1.Insert(16, " ");
                    // Trailing '.' characters are stripped from the end of the whole formatted
                    // string before the label is cut.
                    mRouteID1 = mRouteID1.TrimEnd('.');
                    // Only the first 16 characters are shown, which is "AA/BB/CCCC DD:EE" in the
                    // traced example. The text after the last inserted space is kept only in
                    // mRouteID1.
                    this.tbRouteID1.Text = mRouteID1.Substring(0, 16);
                }
            }

            // Slot 2 follows the same hide-or-fill steps as slot 1, reading CyclopsRouteID2 and
            // writing to the controls numbered 2.
            if (mViewModel.CyclopsRouteID2.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID2.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute2.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName2.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute2Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations2.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute2CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute2Selected.IsEnabled = false;
            }
            else
            {

                // A null result here gives the "?" fallback for slot 2 only. Other slots are
                // looked up on their own.
                Route r2 = GetRouteFromID(mViewModel.CyclopsRouteID2);
                if (r2 != null)
                {
                    this.tbRouteName2.Text = r2.Name;
                    this.tbRouteLocations2.Text = r2.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName2.Text = "?";
                    this.tbRouteLocations2.Text = "?";
                }

                if (mViewModel.CyclopsRouteID2.Length > 12)
                {
                    // Same five inserts, trim and 16-character cut as slot 1, with the result
                    // written to mRouteID2 and tbRouteID2.
                    mRouteID2 = mViewModel.CyclopsRouteID2;
                    mRouteID2 = mRouteID2.Insert(2, "/");
                    mRouteID2 = mRouteID2.Insert(5, "/");
                    mRouteID2 = mRouteID2.Insert(10, " ");
                    mRouteID2 = mRouteID2.Insert(13, ":");
                    mRouteID2 = mRouteID2.Insert(16, " ");
                    mRouteID2 = mRouteID2.TrimEnd('.');
                    this.tbRouteID2.Text = mRouteID2.Substring(0, 16);
                }
            }

            // Slot 3 reads CyclopsRouteID3 and drives the controls numbered 3, using the same
            // marker test.
            if (mViewModel.CyclopsRouteID3.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID3.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute3.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName3.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute3Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations3.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute3CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute3Selected.IsEnabled = false;
            }
            else
            {
                Route r3 = GetRouteFromID(mViewModel.CyclopsRouteID3);
                if (r3 != null)
                {
                    this.tbRouteName3.Text = r3.Name;
                    this.tbRouteLocations3.Text = r3.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName3.Text = "?";
                    this.tbRouteLocations3.Text = "?";
                }

                if (mViewModel.CyclopsRouteID3.Length > 12)
                {
                    // Formats slot 3's ID into mRouteID3 with the insert positions traced for slot
                    // 1.
                    mRouteID3 = mViewModel.CyclopsRouteID3;
                    mRouteID3 = mRouteID3.Insert(2, "/");
                    mRouteID3 = mRouteID3.Insert(5, "/");
                    mRouteID3 = mRouteID3.Insert(10, " ");
                    mRouteID3 = mRouteID3.Insert(13, ":");
                    mRouteID3 = mRouteID3.Insert(16, " ");
                    mRouteID3 = mRouteID3.TrimEnd('.');
                    this.tbRouteID3.Text = mRouteID3.Substring(0, 16);
                }
            }

            // Slot 4 repeats the pattern for CyclopsRouteID4 and the controls numbered 4.
            if (mViewModel.CyclopsRouteID4.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID4.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute4.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName4.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute4Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations4.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute4CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute4Selected.IsEnabled = false;
            }
            else
            {
                Route r4 = GetRouteFromID(mViewModel.CyclopsRouteID4);
                if (r4 != null)
                {
                    this.tbRouteName4.Text = r4.Name;
                    this.tbRouteLocations4.Text = r4.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName4.Text = "?";
                    this.tbRouteLocations4.Text = "?";
                }

                if (mViewModel.CyclopsRouteID4.Length > 12)
                {
                    // Writes slot 4's formatted ID to mRouteID4 and its first 16 characters to
                    // tbRouteID4.
                    mRouteID4 = mViewModel.CyclopsRouteID4;
                    mRouteID4 = mRouteID4.Insert(2, "/");
                    mRouteID4 = mRouteID4.Insert(5, "/");
                    mRouteID4 = mRouteID4.Insert(10, " ");
                    mRouteID4 = mRouteID4.Insert(13, ":");
                    mRouteID4 = mRouteID4.Insert(16, " ");
                    mRouteID4 = mRouteID4.TrimEnd('.');
                    this.tbRouteID4.Text = mRouteID4.Substring(0, 16);
                }
            }

            // Slot 5 repeats the pattern for CyclopsRouteID5. From here on each slot writes to its
            // own mRouteIDn field.
            if (mViewModel.CyclopsRouteID5.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID5.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute5.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName5.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute5Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations5.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute5CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute5Selected.IsEnabled = false;
            }
            else
            {
                Route r5 = GetRouteFromID(mViewModel.CyclopsRouteID5);
                if (r5 != null)
                {
                    this.tbRouteName5.Text = r5.Name;
                    this.tbRouteLocations5.Text = r5.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName5.Text = "?";
                    this.tbRouteLocations5.Text = "?";
                }

                if (mViewModel.CyclopsRouteID5.Length > 12)
                {
                    mRouteID5 = mViewModel.CyclopsRouteID5;
                    mRouteID5 = mRouteID5.Insert(2, "/");
                    mRouteID5 = mRouteID5.Insert(5, "/");
                    mRouteID5 = mRouteID5.Insert(10, " ");
                    mRouteID5 = mRouteID5.Insert(13, ":");
                    mRouteID5 = mRouteID5.Insert(16, " ");
                    mRouteID5 = mRouteID5.TrimEnd('.');
                    this.tbRouteID5.Text = mRouteID5.Substring(0, 16);
                }
            }

            // Slot 6 repeats the pattern for CyclopsRouteID6 and the controls numbered 6.
            if (mViewModel.CyclopsRouteID6.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID6.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute6.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName6.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute6Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations6.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute6CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute6Selected.IsEnabled = false;
            }
            else
            {
                Route r6 = GetRouteFromID(mViewModel.CyclopsRouteID6);
                if (r6 != null)
                {
                    this.tbRouteName6.Text = r6.Name;
                    this.tbRouteLocations6.Text = r6.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName6.Text = "?";
                    this.tbRouteLocations6.Text = "?";
                }

                if (mViewModel.CyclopsRouteID6.Length > 12)
                {
                    mRouteID6 = mViewModel.CyclopsRouteID6;
                    mRouteID6 = mRouteID6.Insert(2, "/");
                    mRouteID6 = mRouteID6.Insert(5, "/");
                    mRouteID6 = mRouteID6.Insert(10, " ");
                    mRouteID6 = mRouteID6.Insert(13, ":");
                    mRouteID6 = mRouteID6.Insert(16, " ");
                    mRouteID6 = mRouteID6.TrimEnd('.');
                    this.tbRouteID6.Text = mRouteID6.Substring(0, 16);
                }
            }

            // Slot 7 repeats the pattern for CyclopsRouteID7 and the controls numbered 7.
            if (mViewModel.CyclopsRouteID7.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID7.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute7.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName7.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute7Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations7.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute7CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute7Selected.IsEnabled = false;
            }
            else
            {
                Route r7 = GetRouteFromID(mViewModel.CyclopsRouteID7);
                if (r7 != null)
                {
                    this.tbRouteName7.Text = r7.Name;
                    this.tbRouteLocations7.Text = r7.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName7.Text = "?";
                    this.tbRouteLocations7.Text = "?";
                }

                if (mViewModel.CyclopsRouteID7.Length > 12)
                {
                    mRouteID7 = mViewModel.CyclopsRouteID7;
                    mRouteID7 = mRouteID7.Insert(2, "/");
                    mRouteID7 = mRouteID7.Insert(5, "/");
                    mRouteID7 = mRouteID7.Insert(10, " ");
                    mRouteID7 = mRouteID7.Insert(13, ":");
                    mRouteID7 = mRouteID7.Insert(16, " ");
                    mRouteID7 = mRouteID7.TrimEnd('.');
                    this.tbRouteID7.Text = mRouteID7.Substring(0, 16);
                }
            }

            // Slot 8 repeats the pattern for CyclopsRouteID8 and the controls numbered 8.
            if (mViewModel.CyclopsRouteID8.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID8.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute8.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName8.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute8Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations8.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute8CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute8Selected.IsEnabled = false;
            }
            else
            {
                Route r8 = GetRouteFromID(mViewModel.CyclopsRouteID8);
                if (r8 != null)
                {
                    this.tbRouteName8.Text = r8.Name;
                    this.tbRouteLocations8.Text = r8.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName8.Text = "?";
                    this.tbRouteLocations8.Text = "?";
                }

                if (mViewModel.CyclopsRouteID8.Length > 12)
                {
                    mRouteID8 = mViewModel.CyclopsRouteID8;
                    mRouteID8 = mRouteID8.Insert(2, "/");
                    mRouteID8 = mRouteID8.Insert(5, "/");
                    mRouteID8 = mRouteID8.Insert(10, " ");
                    mRouteID8 = mRouteID8.Insert(13, ":");
                    mRouteID8 = mRouteID8.Insert(16, " ");
                    mRouteID8 = mRouteID8.TrimEnd('.');
                    this.tbRouteID8.Text = mRouteID8.Substring(0, 16);
                }
            }

            // Slot 9 is the last one. After it, every row has either been hidden or filled in.
            if(mViewModel.CyclopsRouteID9.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                this.tbRouteID9.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute9.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteName9.Visibility = System.Windows.Visibility.Hidden;
                this.imgRoute9Local.Visibility = System.Windows.Visibility.Hidden;
                this.tbRouteLocations9.Visibility = System.Windows.Visibility.Hidden;
                this.tbRoute9CreatedLabel.Visibility = System.Windows.Visibility.Hidden;
                this.cbRoute9Selected.IsEnabled = false;
            }
            else
            {
                Route r9 = GetRouteFromID(mViewModel.CyclopsRouteID9);
                if (r9 != null)
                {
                    this.tbRouteName9.Text = r9.Name;
                    this.tbRouteLocations9.Text = r9.NoLocations.ToString("D3");
                }
                else
                {
                    this.tbRouteName9.Text = "?";
                    this.tbRouteLocations9.Text = "?";
                }

                if (mViewModel.CyclopsRouteID9.Length > 12)
                {
                    mRouteID9 = mViewModel.CyclopsRouteID9;
                    mRouteID9 = mRouteID9.Insert(2, "/");
                    mRouteID9 = mRouteID9.Insert(5, "/");
                    mRouteID9 = mRouteID9.Insert(10, " ");
                    mRouteID9 = mRouteID9.Insert(13, ":");
                    mRouteID9 = mRouteID9.Insert(16, " ");
                    mRouteID9 = mRouteID9.TrimEnd('.');
                    this.tbRouteID9.Text = mRouteID9.Substring(0, 16);
                }
            }
        }

        /// <summary>
        /// Returns the first route, in RouteList order, whose UidString occurs inside routeId. It
        /// returns null when none matches or the list is empty. If the UidStrings of two routes
        /// both occur in the ID, the one earlier in the list wins.
        /// </summary>
        private Route GetRouteFromID(string routeId)
        {
            foreach (Route r in this.mViewModel.RouteList)
            {
                if (routeId.Contains(r.UidString))
                    return r;
            }

            return null;
        }

        private void btnOK_Click(object sender, RoutedEventArgs e)
        {
            // Goes back to the previous page in the navigation journal without starting a
            // download.
            NavigationService.GoBack();
        }

        private void btnDownloadRoutes_Click(object sender, RoutedEventArgs e)
        {
            // The checkboxes of empty slots are read as well. They are disabled, so they pass on
            // whatever checked state the XAML gave them.
            bool route1IsSelected = cbRoute1Selected.IsChecked.Value;
            bool route2IsSelected = cbRoute2Selected.IsChecked.Value;
            bool route3IsSelected = cbRoute3Selected.IsChecked.Value;
            bool route4IsSelected = cbRoute4Selected.IsChecked.Value;
            bool route5IsSelected = cbRoute5Selected.IsChecked.Value;
            bool route6IsSelected = cbRoute6Selected.IsChecked.Value;
            bool route7IsSelected = cbRoute7Selected.IsChecked.Value;
            bool route8IsSelected = cbRoute8Selected.IsChecked.Value;
            bool route9IsSelected = cbRoute9Selected.IsChecked.Value;
            // Passed to the view model as the tenth argument, after the nine slot flags.
            bool deletePostDownload = this.cbDeletePostDownload.IsChecked.Value;

            // The flags go in slot order from 1 to 9. Argument position is the only thing that
            // ties a checkbox to its route slot.
            mViewModel.DownloadCyclopsRoutes(route1IsSelected, 
                                             route2IsSelected, 
                                             route3IsSelected,
                                             route4IsSelected,
                                             route5IsSelected,
                                             route6IsSelected,
                                             route7IsSelected,
                                             route8IsSelected,
                                             route9IsSelected,
                                             deletePostDownload);

            // Navigation happens after DownloadCyclopsRoutes returns. The progress page receives
            // this same view model instance, so any state the download call sets on it is visible
            // there.
            NavigationService.Navigate(new DownloadAllProgress(mViewModel));
     
        }

        private void btnFileBrowse_Click(object sender, RoutedEventArgs e)
        {
            // A Windows Forms folder picker is used from this WPF page. ShowNewFolderButton lets
            // the user create the target folder inside the dialog.
            System.Windows.Forms.FolderBrowserDialog folderDialog = new System.Windows.Forms.FolderBrowserDialog();
            folderDialog.ShowNewFolderButton = true;

            // Cancelling or closing the dialog leaves FileLocation unchanged.
            if (folderDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                // The folder is stored on the view model rather than on this page, so it sits on
                // the same object that receives the download request.
                mViewModel.FileLocation = folderDialog.SelectedPath;
                
            }
        }

        private void btnSend1_Click(object sender, RoutedEventArgs e)
        {
            
        }
    }
}
