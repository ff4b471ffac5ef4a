/*
 * Builds a page that lists up to nine route slots read from the view model and lets the user pick
 * one as the target for sending a route. The view-model constructor fills each slot's controls. A
 * slot whose ID contains the run of ÿ characters has its controls hidden. Otherwise the ID is
 * matched against the view model's RouteList to show a name and location count, and the raw ID is
 * reformatted into a punctuated string for display. Every send button raises
 * SelectedRouteLocationEvent with a slot number and then navigates to SendRouteProgressPage, so
 * the subscriber learns the chosen slot before the progress page exists.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Navigation;

namespace CyclopsLogger
{
    public partial class SendRoutePage : Page
    {
        /// <summary>
        /// Selection flags for slots two to four. btnSend_Click reads the four flags in order from
        /// one to four, and only the first true flag counts.
        /// </summary>
        private bool mSelectedSlot2 = false;
        private bool mSelectedSlot3 = false;
        private bool mSelectedSlot4 = false;

        /// <summary>
        /// Plain accessors over the slot flags. DataContext is the page itself, so XAML bindings
        /// can read and write these.
        /// </summary>
        public bool SelectedSlot1
        {
            get { return mSelectedSlot1; }
            set { mSelectedSlot1 = value; }
        }

        public bool SelectedSlot2
        {
            get { return mSelectedSlot2; }
            set { mSelectedSlot2 = value; }
        }

        public bool SelectedSlot3
        {
            get { return mSelectedSlot3; }
            set { mSelectedSlot3 = value; }
        }
        public bool SelectedSlot4
        {
            get { return mSelectedSlot4; }
            set { mSelectedSlot4 = value; }
        }

        /// <summary>
        /// Exposes the formatted IDs of slots one to four only. Slots five to nine keep their
        /// formatted IDs in fields that have no property.
        /// </summary>
        public string RouteID1
        {
            get { return mRouteID1; }
            set { mRouteID1 = value; }
        }
        public string RouteID2
        {
            get { return mRouteID2; }
            set { mRouteID2 = value; }
        }
        public string RouteID3
        {
            get { return mRouteID3; }
            set { mRouteID3 = value; }
        }
        public string RouteID4
        {
            get { return mRouteID4; }
            set { mRouteID4 = value; }
        }

        /// <summary>
        /// Slot one starts selected, so btnSend_Click sends to slot one unless a binding clears
        /// this flag.
        /// </summary>
        private bool mSelectedSlot1 = true;


        /// <summary>
        /// Raised with the chosen slot number just before navigating to the progress page. The
        /// number is 1 to 9, or 0 from btnSend_Click when no flag is set. The send handlers invoke
        /// it directly, so a subscriber must be attached before any send button is clicked.
        /// </summary>
        public event SelectedRouteLocationEventHandler SelectedRouteLocationEvent;


        /// <summary>
        /// Set only by the constructor that takes a view model. The slot setup and GetRouteFromID
        /// read RouteList and the CyclopsRouteID values from it.
        /// </summary>
        private MyViewModel mViewModel;

        /// <summary>
        /// Placeholder display values, already in the punctuated layout. Each is replaced in the
        /// view-model constructor when that slot's ID is long enough to format. Slot one's field is
        /// also replaced by the raw ID when it is too short.
        /// </summary>
        private string mRouteID1 = "01/01/01 00:00 0001";
        private string mRouteID2 = "01/01/01 00:00 0002";
        private string mRouteID3 = "01/01/01 00:00 0003";
        private string mRouteID4 = "01/01/01 00:00 0004";
        private string mRouteID5 = "01/01/01 00:00 0005";
        private string mRouteID6 = "01/01/01 00:00 0006";
        private string mRouteID7 = "01/01/01 00:00 0007";
        private string mRouteID8 = "01/01/01 00:00 0008";
        private string mRouteID9 = "01/01/01 00:00 0009";


        /// <summary>
        /// Loads the XAML and sets the binding source, but leaves mViewModel unset and fills no
        /// slot controls, so every slot keeps its XAML content.
        /// </summary>
        public SendRoutePage()
        {
            InitializeComponent();

            // Binding against the page itself makes the SelectedSlot and RouteID properties the
            // sources for the XAML bindings.
            DataContext = this;
        }

        public SendRoutePage(MyViewModel mViewModel)
        {
            // The parameter shadows the field of the same name, so the field is assigned through
            // this.
            this.mViewModel = mViewModel;

            // Must run before the checks below, because InitializeComponent creates the named
            // buttons and text blocks.
            InitializeComponent();

            DataContext = this;

            // Collapsed, unlike Hidden, removes the buttons from layout, so the remaining slot
            // buttons close up. The text blocks for slots five to nine are still filled below.
            if( !mViewModel.CyclopsSupports9Routes )
            {
                btnDownloadRoute5.Visibility = Visibility.Collapsed;
                btnDownloadRoute6.Visibility = Visibility.Collapsed;
                btnDownloadRoute7.Visibility = Visibility.Collapsed;
                btnDownloadRoute8.Visibility = Visibility.Collapsed;
                btnDownloadRoute9.Visibility = Visibility.Collapsed;
            }

            // An ID containing this run of ÿ characters hides all six of the slot's controls.
            // Hidden keeps their layout space so the other slots do not shift, and mRouteID1 keeps
            // its placeholder.
            if (mViewModel.CyclopsRouteID1.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID1.Visibility = Visibility.Hidden;
                imgRoute1.Visibility = Visibility.Hidden;
                tbRouteName1.Visibility = Visibility.Hidden;
                imgRoute1Local.Visibility = Visibility.Hidden;
                tbRouteLocations1.Visibility = Visibility.Hidden;
                tbRoute1CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {
                // Name and location count come from the first RouteList entry whose UidString
                // occurs inside the device ID. When none matches, both fields show ?.
                Route route = GetRouteFromID(mViewModel.CyclopsRouteID1);
                if (route != null)
                {
                    tbRouteName1.Text = route.Name;
                    // D3 pads the count to three digits, so 7 becomes 007 and 42 becomes 042.
                    tbRouteLocations1.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName1.Text = "?";
                    tbRouteLocations1.Text = "?";
                }

                // Slot one stores the raw ID before the length test, so an ID of 12 characters or
                // fewer is kept unformatted in mRouteID1. Slots two to nine keep their placeholder
                // in that case, and the text block keeps its XAML text either way.
                mRouteID1 = mViewModel.CyclopsRouteID1;
                // More than 12 characters means the string is at least 13 long. After the first
                // four inserts it has at least 17 characters, so the insert at index 16 stays in
                // range.
                if (mRouteID1.Length > 12)
                {
                    // Each insert index counts the characters already added, so the raw ID is
                    // split into groups of 2, 2, 4, 2, 2 and the rest. For 12345678901234 the
                    // steps give 12/345678901234, then 12/34/5678901234, 12/34/5678 901234,
                    // 12/34/5678 90:1234 and finally 12/34/5678 90:12 34.
                    mRouteID1 = mRouteID1.Insert(2, "/");
                    mRouteID1 = mRouteID1.Insert(5, "/");
                    mRouteID1 = mRouteID1.Insert(10, " ");
                    mRouteID1 = mRouteID1.Insert(13, ":");
                    mRouteID1 = mRouteID1.Insert(16, " ");
                    // Trailing dots are removed from the stored value. The displayed text is cut
                    // from the start of the string, so it is unaffected unless the trimmed string
                    // is short.
                    mRouteID1 = mRouteID1.TrimEnd(new char[] { '.' });

                    // Only the first 16 characters are shown. 12/34/5678 90:12 34 displays as
                    // 12/34/5678 90:12, while the full value stays in mRouteID1.
                    tbRouteID1.Text = mRouteID1.Substring(0, 16);
                }
            }

            // Slots two to nine repeat slot one's steps with their own controls and fields.
            if (mViewModel.CyclopsRouteID2.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID2.Visibility = Visibility.Hidden;
                imgRoute2.Visibility = Visibility.Hidden;
                tbRouteName2.Visibility = Visibility.Hidden;
                imgRoute2Local.Visibility = Visibility.Hidden;
                tbRouteLocations2.Visibility = Visibility.Hidden;
                tbRoute2CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {

                Route route = GetRouteFromID(mViewModel.CyclopsRouteID2);
                if (route != null)
                {
                    tbRouteName2.Text = route.Name;
                    tbRouteLocations2.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName2.Text = "?";
                    tbRouteLocations2.Text = "?";
                }

                // Unlike slot one, the length test comes before copying the ID, so mRouteID2
                // changes only when the ID can be formatted.
                if (mViewModel.CyclopsRouteID2.Length > 12)
                {
                    mRouteID2 = mViewModel.CyclopsRouteID2;
                    mRouteID2 = mRouteID2.Insert(2, "/");
                    mRouteID2 = mRouteID2.Insert(5, "/");
                    mRouteID2 = mRouteID2.Insert(10, " ");
                    mRouteID2 = mRouteID2.Insert(13, ":");
                    mRouteID2 = mRouteID2.Insert(16, " ");
                    mRouteID2 = mRouteID2.TrimEnd(new char[] { '.' });

                    tbRouteID2.Text = mRouteID2.Substring(0, 16);
                }
            }

            if (mViewModel.CyclopsRouteID3.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID3.Visibility = Visibility.Hidden;
                imgRoute3.Visibility = Visibility.Hidden;
                tbRouteName3.Visibility = Visibility.Hidden;
                imgRoute3Local.Visibility = Visibility.Hidden;
                tbRouteLocations3.Visibility = Visibility.Hidden;
                tbRoute3CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {

                Route route = GetRouteFromID(mViewModel.CyclopsRouteID3);
                if (route != null)
                {
                    tbRouteName3.Text = route.Name;
                    tbRouteLocations3.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName3.Text = "?";
                    tbRouteLocations3.Text = "?";
                }

                if (mViewModel.CyclopsRouteID3.Length > 12)
                {
                    mRouteID3 = mViewModel.CyclopsRouteID3;
                    mRouteID3 = mRouteID3.Insert(2, "/");
                    mRouteID3 = mRouteID3.Insert(5, "/");
                    mRouteID3 = mRouteID3.Insert(10, " ");
                    mRouteID3 = mRouteID3.Insert(13, ":");
                    mRouteID3 = mRouteID3.Insert(16, " ");
                    mRouteID3 = mRouteID3.TrimEnd(new char[] { '.' });

                    tbRouteID3.Text = mRouteID3.Substring(0, 16);
                }
            }

            if (mViewModel.CyclopsRouteID4.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID4.Visibility = Visibility.Hidden;
                imgRoute4.Visibility = Visibility.Hidden;
                tbRouteName4.Visibility = Visibility.Hidden;
                imgRoute4Local.Visibility = Visibility.Hidden;
                tbRouteLocations4.Visibility = Visibility.Hidden;
                tbRoute4CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {

                Route route = GetRouteFromID(mViewModel.CyclopsRouteID4);
                if (route != null)
                {
                    tbRouteName4.Text = route.Name;
                    tbRouteLocations4.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName4.Text = "?";
                    tbRouteLocations4.Text = "?";
                }

                if (mViewModel.CyclopsRouteID4.Length > 12)
                {
                    mRouteID4 = mViewModel.CyclopsRouteID4;
                    mRouteID4 = mRouteID4.Insert(2, "/");
                    mRouteID4 = mRouteID4.Insert(5, "/");
                    mRouteID4 = mRouteID4.Insert(10, " ");
                    mRouteID4 = mRouteID4.Insert(13, ":");
                    mRouteID4 = mRouteID4.Insert(16, " ");
                    mRouteID4 = mRouteID4.TrimEnd(new char[] { '.' });

                    tbRouteID4.Text = mRouteID4.Substring(0, 16);
                }
            }

            // Slots five to nine are filled even when their buttons were collapsed above. Their
            // formatted IDs are kept only in fields with no public property.
            if (mViewModel.CyclopsRouteID5.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID5.Visibility = Visibility.Hidden;
                imgRoute5.Visibility = Visibility.Hidden;
                tbRouteName5.Visibility = Visibility.Hidden;
                imgRoute5Local.Visibility = Visibility.Hidden;
                tbRouteLocations5.Visibility = Visibility.Hidden;
                tbRoute5CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {
                Route route = GetRouteFromID(mViewModel.CyclopsRouteID5);
                if (route != null)
                {
                    tbRouteName5.Text = route.Name;
                    tbRouteLocations5.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName5.Text = "?";
                    tbRouteLocations5.Text = "?";
                }

                if (mViewModel.CyclopsRouteID5.Length > 12)
                {
                    mRouteID5 = mViewModel.CyclopsRouteID5;
                    mRouteID5 = mRouteID5.Insert(2, "/");
                    mRouteID5 = mRouteID5.Insert(5, "/");
                    mRouteID5 = mRouteID5.Insert(10, " ");
                    mRouteID5 = mRouteID5.Insert(13, ":");
                    mRouteID5 = mRouteID5.Insert(16, " ");
                    mRouteID5 = mRouteID5.TrimEnd(new char[] { '.' });

                    tbRouteID5.Text = mRouteID5.Substring(0, 16);
                }
            }

            if (mViewModel.CyclopsRouteID6.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID6.Visibility = Visibility.Hidden;
                imgRoute6.Visibility = Visibility.Hidden;
                tbRouteName6.Visibility = Visibility.Hidden;
                imgRoute6Local.Visibility = Visibility.Hidden;
                tbRouteLocations6.Visibility = Visibility.Hidden;
                tbRoute6CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {
                Route route = GetRouteFromID(mViewModel.CyclopsRouteID6);
                if (route != null)
                {
                    tbRouteName6.Text = route.Name;
                    tbRouteLocations6.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName6.Text = "?";
                    tbRouteLocations6.Text = "?";
                }

                if (mViewModel.CyclopsRouteID6.Length > 12)
                {
                    mRouteID6 = mViewModel.CyclopsRouteID6;
                    mRouteID6 = mRouteID6.Insert(2, "/");
                    mRouteID6 = mRouteID6.Insert(5, "/");
                    mRouteID6 = mRouteID6.Insert(10, " ");
                    mRouteID6 = mRouteID6.Insert(13, ":");
                    mRouteID6 = mRouteID6.Insert(16, " ");
                    mRouteID6 = mRouteID6.TrimEnd(new char[] { '.' });

                    tbRouteID6.Text = mRouteID6.Substring(0, 16);
                }
            }

            if (mViewModel.CyclopsRouteID7.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID7.Visibility = Visibility.Hidden;
                imgRoute7.Visibility = Visibility.Hidden;
                tbRouteName7.Visibility = Visibility.Hidden;
                imgRoute7Local.Visibility = Visibility.Hidden;
                tbRouteLocations7.Visibility = Visibility.Hidden;
                tbRoute7CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {
                Route route = GetRouteFromID(mViewModel.CyclopsRouteID7);
                if (route != null)
                {
                    tbRouteName7.Text = route.Name;
                    tbRouteLocations7.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName7.Text = "?";
                    tbRouteLocations7.Text = "?";
                }

                if (mViewModel.CyclopsRouteID7.Length > 12)
                {
                    mRouteID7 = mViewModel.CyclopsRouteID7;
                    mRouteID7 = mRouteID7.Insert(2, "/");
                    mRouteID7 = mRouteID7.Insert(5, "/");
                    mRouteID7 = mRouteID7.Insert(10, " ");
                    mRouteID7 = mRouteID7.Insert(13, ":");
                    mRouteID7 = mRouteID7.Insert(16, " ");
                    mRouteID7 = mRouteID7.TrimEnd(new char[] { '.' });

                    tbRouteID7.Text = mRouteID7.Substring(0, 16);
                }
            }

            if (mViewModel.CyclopsRouteID8.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID8.Visibility = Visibility.Hidden;
                imgRoute8.Visibility = Visibility.Hidden;
                tbRouteName8.Visibility = Visibility.Hidden;
                imgRoute8Local.Visibility = Visibility.Hidden;
                tbRouteLocations8.Visibility = Visibility.Hidden;
                tbRoute8CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {
                Route route = GetRouteFromID(mViewModel.CyclopsRouteID8);
                if (route != null)
                {
                    tbRouteName8.Text = route.Name;
                    tbRouteLocations8.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName8.Text = "?";
                    tbRouteLocations8.Text = "?";
                }

                if (mViewModel.CyclopsRouteID8.Length > 12)
                {
                    mRouteID8 = mViewModel.CyclopsRouteID8;
                    mRouteID8 = mRouteID8.Insert(2, "/");
                    mRouteID8 = mRouteID8.Insert(5, "/");
                    mRouteID8 = mRouteID8.Insert(10, " ");
                    mRouteID8 = mRouteID8.Insert(13, ":");
                    mRouteID8 = mRouteID8.Insert(16, " ");
                    mRouteID8 = mRouteID8.TrimEnd(new char[] { '.' });

                    tbRouteID8.Text = mRouteID8.Substring(0, 16);
                }
            }

            // Last slot, with the same marker test, lookup and formatting as the earlier slots.
            if (mViewModel.CyclopsRouteID9.Contains("ÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿÿ"))
            {
                tbRouteID9.Visibility = Visibility.Hidden;
                imgRoute9.Visibility = Visibility.Hidden;
                tbRouteName9.Visibility = Visibility.Hidden;
                imgRoute9Local.Visibility = Visibility.Hidden;
                tbRouteLocations9.Visibility = Visibility.Hidden;
                tbRoute9CreatedLabel.Visibility = Visibility.Hidden;
            }
            else
            {
                Route route = GetRouteFromID(mViewModel.CyclopsRouteID9);
                if (route != null)
                {
                    tbRouteName9.Text = route.Name;
                    tbRouteLocations9.Text = route.NoLocations.ToString("D3");
                }
                else
                {
                    tbRouteName9.Text = "?";
                    tbRouteLocations9.Text = "?";
                }

                if (mViewModel.CyclopsRouteID9.Length > 12)
                {
                    mRouteID9 = mViewModel.CyclopsRouteID9;
                    mRouteID9 = mRouteID9.Insert(2, "/");
                    mRouteID9 = mRouteID9.Insert(5, "/");
                    mRouteID9 = mRouteID9.Insert(10, " ");
                    mRouteID9 = mRouteID9.Insert(13, ":");
                    mRouteID9 = mRouteID9.Insert(16, " ");
                    mRouteID9 = mRouteID9.TrimEnd(new char[] { '.' });

                    tbRouteID9.Text = mRouteID9.Substring(0, 16);
                }
            }
        }

        /// <summary>
        /// Linear search over the view model's RouteList that returns the first route whose
        /// UidString is a substring of routeId. If several UidStrings occur in the same ID, list
        /// order decides the match.
        /// </summary>
        private Route GetRouteFromID(string routeId)
        {
            foreach(Route r in mViewModel.RouteList)
            {
                // Substring matching lets a device ID that carries extra characters around the
                // route's UidString still match.
                if (routeId.Contains(r.UidString))
                {
                    return r;
                }
            }

            // Null makes the caller show ? for both name and location count.
            return null;
        }

        /// <summary>
        /// Sends to the first selected slot among one to four, checked in order. If SelectedSlot1
        /// and SelectedSlot3 are both true, slot 1 is sent.
        /// </summary>
        private void btnSend_Click(object sender, RoutedEventArgs e)
        {
            // Stays 0 when none of the four flags is set, and 0 is then passed to the event.
            int selectedSlotNumber = 0;
            if (SelectedSlot1)
            {
                selectedSlotNumber = 1;
            }
            else if (SelectedSlot2)
            {
                selectedSlotNumber = 2;
            }
            else if (SelectedSlot3)
            {
                selectedSlotNumber = 3;
            }
            else if (SelectedSlot4)
            {
                selectedSlotNumber = 4;
            }

            // The handler runs synchronously here, so it has returned before the progress page is
            // created.
            SelectedRouteLocationEvent(selectedSlotNumber);

            // A fresh SendRouteProgressPage is created for every send and receives no arguments.
            // The slot number reaches other code only through the event.
            NavigationService.Navigate(new SendRouteProgressPage());
        }

        /// <summary>
        /// Returns to the previous page in the navigation history without raising the event, so no
        /// slot is chosen.
        /// </summary>
        private void btnCancel_Click(object sender, RoutedEventArgs e)
        {
            NavigationService.GoBack();
        }

        /// <summary>
        /// Per-slot buttons skip the selection flags and send a fixed slot number. The nine
        /// handlers differ only in that number.
        /// </summary>
        private void btnSend1_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(1);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        private void btnSend2_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(2);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        private void btnSend3_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(3);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        private void btnSend4_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(4);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        /// <summary>
        /// Buttons five to nine are collapsed by the constructor when nine routes are not
        /// supported, and then these handlers cannot be reached from the page.
        /// </summary>
        private void btnSend5_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(5);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        private void btnSend6_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(6);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        private void btnSend7_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(7);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        private void btnSend8_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(8);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
        /// <summary>
        /// Slot nine, the highest number this page raises.
        /// </summary>
        private void btnSend9_Click(object sender, RoutedEventArgs e)
        {
            SelectedRouteLocationEvent(9);
            NavigationService.Navigate(new SendRouteProgressPage());
        }
    }
}
