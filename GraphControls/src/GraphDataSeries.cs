using System;
using System.Windows.Media;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;

namespace GraphControls
{
    public class GraphDataSeries : INotifyPropertyChanged
    {
        private ObservableCollection<GraphDataPoint> _dataSet;
        private Brush _lineBrush = Brushes.Blue;
        private Brush _markerBrush = Brushes.Red;
        private Pen _linePen = new Pen(Brushes.Blue, 1);
        private Pen _markerPen = new Pen(Brushes.Red, 1);
        private bool _visible = true;
        private int _lineThickness = 1;

        /// <summary>
        /// Per-series drawing state. As a struct field it is updated in place, as Notify does with
        /// NewData.
        /// </summary>
        internal GraphDrawInfo DrawData;

        public GraphDataSeries()
        {
            SeriesName = "Data";
            Visible = true;
            // The SeriesData setter hooks the collection, so any add, remove, replace or reset of
            // the points raises a SeriesData change.
            SeriesData = new ObservableCollection<GraphDataPoint>();
        }

        public GraphDataSeries(string Name)
        {
            SeriesName = Name;
            Visible = true;
            SeriesData = new ObservableCollection<GraphDataPoint>();
        }

        protected void Notify(string propName)
        {
            // NewData is raised only while some handler is attached. With no subscriber, a change
            // leaves DrawData untouched.
            if (PropertyChanged != null)
            {
                DrawData.NewData = true;
                PropertyChanged(this, new PropertyChangedEventArgs(propName));
            }
        }
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// True when at least one PropertyChanged handler is attached.
        /// </summary>
        internal bool hasEvent()
        {
            if (PropertyChanged == null) { return false; }
            return true;
        }
        /// <summary>
        /// Gets an object of the max and min values of the data
        /// </summary>
        /// <returns>The minimum and maximum X and Y values of the data</returns>
        public ScaleDataStruct GetDataInfo()
        {
            // An empty series returns Double.MaxValue for MinX and MinY and Double.MinValue for
            // MaxX and MaxY, so min exceeds max. NaN coordinates fail every comparison and are
            // ignored. Example: points (1,5) and (3,2) give MinX 1, MaxX 3, MinY 2, MaxY 5.
            double tempminx = Double.MaxValue;
            double tempminy = Double.MaxValue;
            double tempmaxx = Double.MinValue;
            double tempmaxy = Double.MinValue;
            int tempcount = _dataSet.Count;
            for (int i = 0; i < tempcount; i++)
            {
                if (_dataSet[i].X < tempminx)
                {
                    tempminx = _dataSet[i].X;
                }
                if (_dataSet[i].Y < tempminy)
                {
                    tempminy = _dataSet[i].Y;
                }
                if (_dataSet[i].X > tempmaxx)
                {
                    tempmaxx = _dataSet[i].X;
                }
                if (_dataSet[i].Y > tempmaxy)
                {
                    tempmaxy = _dataSet[i].Y;
                }
            }
            ScaleDataStruct dataInfo = new ScaleDataStruct();
            dataInfo.MaxX = tempmaxx;
            dataInfo.MaxY = tempmaxy;
            dataInfo.MinX = tempminx;
            dataInfo.MinY = tempminy;
            return dataInfo;
        }
        #region Public properties


        /// <summary>
        /// The pen used to draw the line of this series
        /// </summary>
        public Pen LinePen
        {
            get { return _linePen; }
        }

        /// <summary>
        /// The pen used to draw the markers of this series
        /// </summary>
        public Pen MarkerPen
        {
            get { return _markerPen; }
        }

        /// <summary>
        /// The line color of this series
        /// </summary>
        public Brush LineBrush
        {
            get { return _lineBrush; }
            set
            {
                // The supplied brush itself is frozen, so the caller can no longer modify it, and
                // a null brush throws here. The pen is rebuilt with the current thickness and
                // frozen as well.
                _lineBrush = value;
                _lineBrush.Freeze();
                _linePen = new Pen(_lineBrush, _lineThickness);
                _linePen.Freeze();
                Notify("LineBrush");
                Notify("LinePen");
            }
        }

        /// <summary>
        /// The marker color of this series
        /// </summary>
        public Brush MarkerBrush
        {
            get { return _markerBrush; }
            set
            {
                _markerBrush = value;
                _markerBrush.Freeze();
                // Marker outlines are always one unit thick, independent of LineThickness.
                _markerPen = new Pen(_markerBrush, 1);
                _markerPen.Freeze();
                Notify("MarkerBrush");
                Notify("MarkerPen");
            }
        }

        /// <summary>
        /// Name of this data series
        /// </summary>
        public string SeriesName { get; set; }



        /// <summary>
        /// Field which indicates if this data series is visible
        /// </summary>
        public bool Visible
        {
            get { return _visible; }
            set
            {
                _visible = value;
                Notify("Visible");
            }
        }

        public int LineThickness
        {
            get { return _lineThickness; }
            set
            {
                _lineThickness = value;
                // The line pen is rebuilt so it keeps the current brush with the new thickness.
                _linePen = new Pen(_lineBrush, _lineThickness);
                _linePen.Freeze();
                Notify("LineThickness");
            }
        }
        #endregion

        #region Private/internal members

        #region private GraphDataStruct

        internal struct GraphDrawInfo
        {
            public Point[] ScaledPoints;
            public Point[] DrawnPoints;
            public int FirstDrawn;
            public int[] DrawIndices;
            public bool NewData;
        }

        #endregion

        /// <summary>
        /// The container for the data points. Using a bindable collection type.
        /// </summary>
        public ObservableCollection<GraphDataPoint> SeriesData
        {
            get { return _dataSet; }
            set
            {
                if (_dataSet != null) _dataSet.CollectionChanged -= SeriesData_CollectionChanged;
                _dataSet = value;
                if (_dataSet != null) _dataSet.CollectionChanged += SeriesData_CollectionChanged;
                Notify("SeriesData");
            }
        }

        void SeriesData_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            Notify("SeriesData");
        }
        #endregion

        #region Structs
        public struct ScaleDataStruct
        {
            public double MinX, MinY, MaxX, MaxY;
        }
            #endregion
    }
}
