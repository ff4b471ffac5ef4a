/*
 * Holds one route entry's settings (ID, description, emissivity, window factor and window flag)
 * together with child entries of the same type, and reports changes through
 * INotifyPropertyChanged. Each edit to those settings, and each property change reported by a
 * child in Items, goes through ItemEdited. ItemEdited builds a fresh UidString and sets
 * CyclopsRouteSlot back to 0. Setting the slot to a different value raises change events for both
 * CyclopsRouteSlot and Items, so listeners bound to either one refresh. Children are hooked up as
 * they enter Items and unhooked as they leave it.
 */
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace CyclopsLogger
{
    class RouteItem : INotifyPropertyChanged
    {
        private double mWindow = 1.0;
        private string mID = "";
        private string mDescription = "";
        private double mEmissivity = 1.0;
        private string mUidString = "";

        /// <summary>
        /// Reset to 0 by every edit of this item or of one of its children.
        /// </summary>
        private int mCyclopsRouteSlot = 0;
        private bool mWindowEnabled = false;

        private bool mIsChanged = false;

        #region Getters and Setters

        public string ID
        {
            get { return mID; }
            set
            {
                mID = value;
                ItemEdited();
            }
        }

        public string Description
        {
            get { return mDescription; }
            set
            {
                mDescription = value;
                ItemEdited();
            }
        }

        public double Emissivity
        {
            get { return mEmissivity; }
            set
            {
                mEmissivity = value;
                ItemEdited();
            }
        }

        public double Window
        {
            get { return mWindow; }
            set
            {
                mWindow = value;
                ItemEdited();
            }
        }

        public bool WindowEnabled
        {
            get { return mWindowEnabled; }
            set
            {
                mWindowEnabled = value;
                ItemEdited();
            }
        }

        public bool IsRoute { get; set; }


        public string Notes { get; set; }

        public string UidString { get { return mUidString; } set { mUidString = value; InvokePropertyChanged(new PropertyChangedEventArgs("UidString")); } }

        public DateTime CreatedOn { get; set; }

        public ObservableCollection<RouteItem> Items { get; set; }

        /// <summary>
        /// Only a real change raises events, so ItemEdited raises nothing further when the slot is
        /// already 0.
        /// </summary>
        public int CyclopsRouteSlot
        {
            get
            {
                return mCyclopsRouteSlot;
            }
            set
            {
                if (mCyclopsRouteSlot != value)
                {
                    mCyclopsRouteSlot = value;
                    InvokePropertyChanged(new PropertyChangedEventArgs("CyclopsRouteSlot"));
                    RefreshItems();
                }
                
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// The property setters run ItemEdited before Items exists, so each assignment regenerates
        /// UidString; id must not be null because CreateUidString pads it. Items is created last,
        /// and only from then on do children's changes reach this item.
        /// </summary>
        public RouteItem(string id, string description, double emissivity, double window, bool windowEnabled, bool isRoute = false, string notes = "")
        {
            ID = id;
            Description = description;
            Emissivity = emissivity;
            Window = window;
            Notes = notes;
            WindowEnabled = windowEnabled;
            IsRoute = isRoute;
            CreatedOn = DateTime.Now;
            UidString = CreateUidString();

            Items = new ObservableCollection<RouteItem>();
            Items.CollectionChanged += new System.Collections.Specialized.NotifyCollectionChangedEventHandler(Items_CollectionChanged);
        }
        #endregion

        #region Events

        /// <summary>
        /// Subscribes each added child to item_PropertyChanged and unsubscribes each removed one,
        /// so only children currently in Items mark this item as edited.
        /// </summary>
        void Items_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            if (e.NewItems != null)
            {
                foreach (object o in e.NewItems)
                {
                    (o as INotifyPropertyChanged).PropertyChanged += new PropertyChangedEventHandler(item_PropertyChanged);
                }
            }
            if (e.OldItems != null)
            {
                foreach (object o in e.OldItems)
                {
                    (o as INotifyPropertyChanged).PropertyChanged -= new PropertyChangedEventHandler(item_PropertyChanged);
                }
            }
        }

        /// <summary>
        /// Any child property change counts as an edit of this item, including a child's own
        /// UidString refresh.
        /// </summary>
        void item_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            ItemEdited();
        }

        #endregion

        #region Private Methods

        private void ItemEdited()
        {
            UidString = CreateUidString();
            CyclopsRouteSlot = 0;       // Reset cyclops route to new value (0)
        }

        private void RefreshItems()
        {
            InvokePropertyChanged(new PropertyChangedEventArgs("Items"));
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Joins the local short date, the UTC hour and minute as four digits, and the ID
        /// left-padded with zeros to three characters, then strips ':' and '/'. For ID "7" at 09:05
        /// UTC the tail is "0905007"; any other date separator is kept.
        /// </summary>
        public string CreateUidString()
        {
            DateTime now = DateTime.Now;
            string theDate = now.ToShortDateString();
            string theTime = now.ToShortTimeString();
            theTime = DateTime.UtcNow.Hour.ToString().PadLeft(2, '0') + DateTime.UtcNow.Minute.ToString().PadLeft(2, '0');
            string str = theDate + theTime + ID.PadLeft(3, '0');
            str = str.Replace(":", String.Empty);
            str = str.Replace("/", String.Empty);
            return str;
        }

        #endregion

        #region Property Changed

        public event PropertyChangedEventHandler PropertyChanged;
        public void InvokePropertyChanged(PropertyChangedEventArgs e)
        {
            // Copying the delegate first means a handler removed between the null check and the
            // call cannot cause a null invocation.
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null) handler(this, e);
        }

        #endregion

    } // End of RouteItem class
}
