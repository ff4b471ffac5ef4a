/*
 * Draws one or more data series as line graphs with markers inside a WPF user control, and lets
 * the user zoom with a dragged box, pan, and drag scroll-position strips. Rendering is split over
 * three DrawingVisuals handed to a GraphCanvas: a background layer with grid, labels and strips, a
 * layer for series lines and markers, and an overlay for the hover callout or zoom box. DrawGraph
 * is the central path: CalculateScales turns the data bounds and the current view bounds into
 * pixels-per-unit scales and scaled points, then DrawGraphBackground and DrawGraphData map those
 * to screen positions, and the callout is rebuilt for the last mouse position. Most setters and
 * data changes redraw either at once or through Redraw, which coalesces requests on a 50 ms
 * one-shot timer and marshals to the UI thread. Mouse handlers and a 400 ms eased animation change
 * the view bounds, which CalculateScales keeps while autoscale is off.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;



namespace GraphControls
{
    /// <summary>
    /// GraphControl - A control to display a line graph for any set of datapoints.
    /// </summary>
    /// 
    public partial class GraphControl : UserControl
    {
        /// <summary>
        /// Setting the borders casts each side to whole pixels for the layout fields, rebuilds the
        /// plot and clip rectangles and redraws at once, so fractional values are truncated; a left
        /// side of 56.7 is used as 56.
        /// </summary>
        public Thickness GraphBorders
        {
            get { return _graphBorders; }
            set
            {
                _graphBorders = value;
                _graphTopBorder = (int)_graphBorders.Top;
                _graphBottomBorder = (int)_graphBorders.Bottom;
                _graphLeftBorder = (int)_graphBorders.Left;
                _graphRightBorder = (int)_graphBorders.Right;
                InitGraphDrawAreas();
                DrawGraph();
            }
        }


        /// <summary>
        /// When true, X positions come from each point's PointTime instead of its X value, the X
        /// range becomes the last GraphTimeSpan seconds ending at GraphEndTime, and X labels show
        /// clock times. Setting it does not redraw by itself.
        /// </summary>
        public bool TimeMode { get; set; }

        /// <summary>
        /// The text is kept and rebuilt as formatted text with the current axis font and text
        /// brush, so changing the font or text brush later does not restyle an existing label until
        /// the label is set again.
        /// </summary>
        public string AxisLabelX
        {
            get { return _xAxisText; }
            set
            {
                _xAxisText = value;
                SetXAxisLabel(_xAxisText);
            }
        }

        public string AxisLabelY
        {
            get { return _yAxisText; }
            set
            {
                _yAxisText = value;
                SetYAxisLabel(_yAxisText);
            }
        }

        /// <summary>
        /// Chooses the marker shape in DrawGraphData: an open X when true, a filled square when
        /// false. Takes effect on the next draw.
        /// </summary>
        public bool UseCrossMarkers { get; set; }

     
        /// <summary>
        /// Reference time of the right edge in time mode; DrawGraphData shifts every point by it
        /// and the X labels are clock times relative to it.
        /// </summary>
        public DateTime GraphEndTime
        {
            get { return _graphEndTime; }
            set
            {
                _graphEndTime = value;
                DrawGraph();
            }
        }

        /// <summary>
        /// Brush setters store the brush and run InitBrushes, which freezes every brush and
        /// rebuilds the pens; a brush that cannot be frozen makes the setter throw. Background
        /// brushes redraw only the background layer, zoom box brushes redraw everything.
        /// </summary>
        public Brush GraphBackgroundBrush
        {
            get { return _graphBrushBackground; }
            set
            {
                _graphBrushBackground = value;
                InitBrushes();
                DrawGraphBackground();
            }
        }

        public Brush ZoomBoxLineBrush
        {
            get { return _brushZoomBox; }
            set
            {
                _brushZoomBox = value;
                InitBrushes();
                DrawGraph();
            }
        }

        public Brush ScrollPositionBrush
        {
            get { return _brushScrollMarker; }
            set
            {
                _brushScrollMarker = value;
                InitBrushes();
                DrawGraphBackground();
            }
        }
        public Brush ScrollPositionDragBrush
        {
            get { return _brushScrollMarkerDrag; }
            set
            {
                _brushScrollMarkerDrag = value;
                InitBrushes();
                DrawGraphBackground();
            }
        }
        public Brush ZoomBoxFillBrush
        {
            get { return _brushZoomBoxFill; }
            set
            {
                _brushZoomBoxFill = value;
                InitBrushes();
                DrawGraph();
            }
        }

        public Brush GraphTextBrush
        {
            get { return _graphBrushChrome; }
            set
            {
                _graphBrushChrome = value;
                InitBrushes();
                DrawGraphBackground();
            }
        }

        public Brush GraphGridLineBrush
        {
            get { return _graphBrushGridLine; }
            set
            {
                _graphBrushGridLine = value;
                InitBrushes();
                DrawGraphBackground();
            }
        }

        /// <summary>
        /// This setter freezes only the new brush and rebuilds its own pen instead of calling
        /// InitBrushes; the callout leader, box border and highlight square use that pen.
        /// </summary>
        public Brush OverlayLineBrush
        {
            get { return _graphBrushOverlayLine; }
            set
            {
                _graphBrushOverlayLine = value;
                _graphBrushOverlayLine.Freeze();
                _graphPenOverlayLine = new Pen(_graphBrushOverlayLine, 1);
                _graphPenOverlayLine.Freeze();
                DrawGraph();
            }
        }

        public Brush OverlayFillBrush
        {
            get { return _graphBrushOverlayFill; }
            set
            {
                _graphBrushOverlayFill = value;
                _graphBrushOverlayFill.Freeze();
                DrawGraph();
            }
        }

        public Brush OverlayTextBrush
        {
            get { return _graphBrushOverlayText; }
            set
            {
                _graphBrushOverlayText = value;
                _graphBrushOverlayText.Freeze();
                DrawGraph();
            }
        }

        /// <summary>
        /// Turning autoscale on makes the next CalculateScales reset the view to the data bounds;
        /// the redraw is deferred through Redraw.
        /// </summary>
        public bool AutoScale
        {
            get { return _autoScale; }
            set
            {
                _autoScale = value;
                Redraw();
            }
        }
        /// <summary>
        /// Explicit view bounds are ignored while AutoScale is true, so it must be turned off
        /// first. CalculateScales turns autoscale back on if any bound lies outside the rounded
        /// data bounds; MinX = -5 with data starting at 0 is replaced on the next draw.
        /// </summary>
        public double MinX
        {
            get { return _graphMinX; }
            set
            {
                if (_autoScale) return;
                _graphMinX = value;
                Redraw();
            }
        }
        public double MinY
        {
            get { return _graphMinY; }
            set
            {
                if (_autoScale) return;
                _graphMinY = value;
                Redraw();
            }
        }
        public double MaxX
        {
            get { return _graphMaxX; }
            set
            {
                if (_autoScale) return;
                _graphMaxX = value;
                Redraw();
            }
        }
        public double MaxY
        {
            get { return _graphMaxY; }
            set
            {
                if (_autoScale) return;
                _graphMaxY = value;
                Redraw();
            }
        }

        /// <summary>
        /// Builds the label as 12-point text in the axis font and text brush, and redraws both
        /// layers immediately rather than through the redraw timer.
        /// </summary>
        public void SetXAxisLabel(string labelText)
        {
                _xAxisLabel = new FormattedText(labelText, CultureInfo.CurrentUICulture, System.Windows.FlowDirection.LeftToRight, _graphAxisFont, 12, _graphBrushChrome);
                DrawGraphBackground();
                DrawGraph();
        }

        public void SetYAxisLabel(string labelText)
        {
                _yAxisLabel = new FormattedText(labelText, CultureInfo.CurrentUICulture, System.Windows.FlowDirection.LeftToRight, _graphAxisFont, 12, _graphBrushChrome);
                DrawGraphBackground();
                DrawGraph();
        }

        /// <summary>
        /// Replacing the collection moves the change handler from the old collection to the new
        /// one, then simulates a Reset so each series gets its redraw handler and the points are
        /// rescaled.
        /// </summary>
        public ObservableCollection<GraphDataSeries> GraphData
        {
            get { return _graphData; }
            set
            {
                _graphData.CollectionChanged -= _graphData_CollectionChanged;
                _graphData = value;
                _graphData.CollectionChanged += _graphData_CollectionChanged;
                _graphData_CollectionChanged(_graphData, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
                DrawGraph();
            }
        }


        /// <summary>
        /// Only rebuilds the typeface used for grid numbers and the callout; the axis labels keep
        /// the font they were created with until set again.
        /// </summary>
        public FontFamily GraphAxisText
        {
            get { return _graphAxisFontFamily; }
            set
            {
                _graphAxisFontFamily = value;
                _graphAxisFont = new Typeface(_graphAxisFontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal);
                DrawGraphBackground();
            }
        }

        /// <summary>
        /// The size is the half-width in pixels of each marker and of the hover square, and sets
        /// the hover hit distance in FindNear. Values are clamped to 1..10, so 0.5 becomes 1 and 12
        /// becomes 10.
        /// </summary>
        public double GraphMarkerSize
        {
            get { return _graphMarkerSize; }
            set
            {
                _graphMarkerSize = value;
                if (_graphMarkerSize < 1) _graphMarkerSize = 1;
                if (_graphMarkerSize > 10) _graphMarkerSize = 10;

                DrawGraph();
            }
        }

        /// <summary>
        /// Switches the edge mode of the whole control between default anti-aliased rendering and
        /// aliased rendering; no redraw is requested here.
        /// </summary>
        public bool AntiAlias
        {
            get { return _antiAlias; }
            set
            {
                _antiAlias = value;
                if (_antiAlias)
                {
                    RenderOptions.SetEdgeMode(this, EdgeMode.Unspecified);
                }
                else
                {
                    RenderOptions.SetEdgeMode(this, EdgeMode.Aliased);
                }
            }
        }

        
        private Typeface _graphAxisFont = new Typeface(SystemFonts.MessageFontFamily, FontStyles.Normal, FontWeights.Normal, FontStretches.Normal);

        /// <summary>
        /// Pixel margins around the plot; they mirror _graphBorders, whose Thickness order is left,
        /// top, right, bottom, and the GraphBorders setter keeps both in step.
        /// </summary>
        private int _graphTopBorder = 5, _graphBottomBorder = 35, _graphLeftBorder = 56, _graphRightBorder = 5;

        /// <summary>
        /// Thickness in pixels of the two scroll-position strips, drawn just left of and just below
        /// the plot; also the hit area for strip dragging.
        /// </summary>
        private double _scrollBarWidth = 5;

        private double _graphMarkerSize = 3;

        private bool _autoScale = true;
        private Boolean _antiAlias = true;

        private Thickness _graphBorders = new Thickness(56, 5, 5, 35);
        private Brush _graphBrushBackground = Brushes.DarkGray;
        private Brush _graphBrushPoints = Brushes.Yellow;
        private Brush _graphBrushLine = Brushes.WhiteSmoke;
        private Brush _graphBrushChrome = Brushes.White;
        private Brush _graphBrushGridLine = Brushes.Gray;
        private Brush _graphBrushOverlayLine = Brushes.Red;
        private Brush _graphBrushOverlayFill = Brushes.Black;
        private Brush _graphBrushOverlayText = Brushes.White;
        private Brush _brushZoomBox = Brushes.WhiteSmoke;
        private Brush _brushZoomBoxFill = new SolidColorBrush(Color.FromArgb(128, 255, 255, 255));
        private Brush _brushScrollMarker = new SolidColorBrush(Color.FromArgb(110, 100, 100, 100));
        private Brush _brushScrollMarkerDrag = new SolidColorBrush(Color.FromArgb(190, 230, 230, 230));

        private FontFamily _graphAxisFontFamily = SystemFonts.MessageFontFamily;

        private string _xAxisText = "X";
        private string _yAxisText = "Y";

        /// <summary>
        /// Builds the three drawing layers and the canvas that shows them, sets up the collection
        /// and timers, and in the designer adds a sample series. The axis labels are created last
        /// because SetXAxisLabel and SetYAxisLabel draw, which needs the canvas, visuals and
        /// brushes already in place.
        /// </summary>
        public GraphControl()
        {
            this.InitializeComponent();

           
            TimeMode = false;
            UseCrossMarkers = true;

            // Checked once; it decides whether sample data is added and whether DrawGraphData
            // shows a sample callout.
            _designMode = DesignerProperties.GetIsInDesignMode(this);

            _graphCanvas = new GraphCanvas();
            
            _graphCanvas.HorizontalAlignment = System.Windows.HorizontalAlignment.Stretch;
            _graphCanvas.VerticalAlignment = System.Windows.VerticalAlignment.Stretch;

            // Created without a due time, so the timer stays idle until Redraw arms it.
            _redrawTimer = new System.Threading.Timer(redrawTimerTick);
            _graphImage = new DrawingVisual();
            _graphImageBackground = new DrawingVisual();
            _graphImageOverlay = new DrawingVisual();

            // The canvas is given the three visuals that DrawGraphBackground, DrawGraphData and
            // the overlay methods render into.
            _graphCanvas.backVisual = _graphImageBackground;
            _graphCanvas.graphVisual = _graphImage;
            _graphCanvas.OverlayVisual = _graphImageOverlay;

            mGrid.Children.Add(_graphCanvas);
  
            // Subscribed before the design-time series is added, so that Add goes through the
            // normal change handler.
            _graphData = new ObservableCollection<GraphDataSeries>();
            _graphData.CollectionChanged += _graphData_CollectionChanged;

            _overlayActive = false;

       
           _drawPointsList = new List<Point>();
    
            // Freezes the default brushes and builds the pens every draw method uses; must run
            // before the first draw.
            InitBrushes();


            // The zoom icon comes from an image element in the markup and is drawn at the top-left
            // corner of the zoom box.
            _zoomBoxIcon = image1.Source;

            // Render priority on the UI thread, so each tick can change the view bounds and redraw
            // directly.
            _zoomAnimTimer = new DispatcherTimer(DispatcherPriority.Render);
            _zoomAnimTime = new Stopwatch();
            _zoomAnimTimer.Tick += _zoomAnimTimer_Tick;
            
            if (_designMode && _graphData.Count == 0)
            {
                GraphDataSeries ds = new GraphDataSeries();
                ds.SeriesData.Add(new GraphDataPoint(10,10, DateTime.Now.AddSeconds(-7)));
                ds.SeriesData.Add(new GraphDataPoint(15,20, DateTime.Now.AddSeconds(-6)));
                ds.SeriesData.Add(new GraphDataPoint(20,30, DateTime.Now.AddSeconds(-5)));
                ds.SeriesData.Add(new GraphDataPoint(25,40, DateTime.Now.AddSeconds(-4)));
                ds.SeriesData.Add(new GraphDataPoint(30, 50, DateTime.Now.AddSeconds(-3)));
                ds.SeriesData.Add(new GraphDataPoint(35, 60, DateTime.Now.AddSeconds(-2)));
                _graphData.Add(ds);
             
            }



            SetXAxisLabel(_xAxisText);
            SetYAxisLabel(_yAxisText);

        }

        /// <summary>
        /// Runs for every change of the series collection. Each series whose hasEvent() returns
        /// false gets a handler that calls Redraw when any of its properties change, so edits to a
        /// series are redrawn without the owner calling Redraw. The rescale flag makes
        /// CalculateScales rebuild scaled points even when the scales are unchanged.
        /// </summary>
        void _graphData_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            foreach (GraphDataSeries g in _graphData)
            {
                if (!g.hasEvent())
                {

                    g.PropertyChanged += (s, ev) =>
                    {
                        Redraw();
                    };
                }

            }

            _rescaleRequired = true;
            Redraw();
        }

        /// <summary>
        /// Requests a redraw 50 ms from now. Each call restarts the one-shot timer, so a burst of
        /// changes, such as points added in a loop, ends in a single draw 50 ms after the last one.
        /// </summary>
        public void Redraw()
        {
            _redrawTimer.Change(50, System.Threading.Timeout.Infinite);
        }

        /// <summary>
        /// Timer callbacks run on a thread-pool thread, so the draw is marshalled synchronously to
        /// the dispatcher that owns the graph area; the drawing objects belong to that thread.
        /// </summary>
        void redrawTimerTick(object o)
        {
            GraphArea.Dispatcher.Invoke(new Action(() =>
            {
                DrawGraph();
            }));

        }

        /// <summary>
        /// Derives the plot rectangle from the graph area's current size and the borders. A 300 by
        /// 200 area with the default borders gives a plot 239 wide and 160 high at (56, 5). Sizes
        /// under 1 pixel fall back to 10 so the scales computed later stay positive.
        /// </summary>
        void InitGraphDrawAreas()
        {
           

            _controlActualHeight = GraphArea.ActualHeight;
            _controlActualWidth = GraphArea.ActualWidth;


            _graphHeight = _controlActualHeight - (_graphTopBorder + _graphBottomBorder);
            _graphWidth = _controlActualWidth - (_graphLeftBorder + _graphRightBorder);

            if (_graphWidth < 1)
            {
                _graphWidth = 10;

            }
            if (_graphHeight < 1)
            {
                _graphHeight = 10;

            }
          
            // The full-area clip bounds the background layer; the plot clip cuts series lines at
            // the borders when points lie outside the view bounds.
            _graphBackgroundRect = new System.Windows.Rect(0, 0, _controlActualWidth, _controlActualHeight);
            _graphGraphAreaClip = new RectangleGeometry(new System.Windows.Rect(_graphLeftBorder, _graphTopBorder, _graphWidth, _graphHeight));
            _graphGraphAreaClip.Freeze();
            _graphFullAreaClip = new RectangleGeometry(_graphBackgroundRect);

            _graphFullAreaClip.Freeze();
          
        }

        void InitBrushes()
        {

            _graphBrushBackground.Freeze();

            _graphBrushPoints.Freeze();
            _graphPenPoints = new Pen(_graphBrushPoints, 1.5);
            _graphPenPoints.Freeze();

            _graphBrushLine.Freeze();
            _graphPenLine = new Pen(_graphBrushLine, 2);
            _graphPenLine.Freeze();

            _graphBrushChrome.Freeze();
            _graphPenChrome = new Pen(_graphBrushChrome, 1);
            _graphBrushChrome.Freeze();

            _graphBrushGridLine.Freeze();
            _graphPenGridLine = new Pen(_graphBrushGridLine, 1);
            _graphPenGridLine.Freeze();

            _graphBrushOverlayLine.Freeze();
            _graphPenOverlayLine = new Pen(_graphBrushOverlayLine, 1);
            _graphPenOverlayLine.Freeze();

            _brushZoomBox.Freeze();
            _brushZoomBoxFill.Freeze();
            _penZoomBox = new Pen(_brushZoomBox, 2);
            _penZoomBox.Freeze();

            _brushScrollMarker.Freeze();
            _brushScrollMarkerDrag.Freeze();

        }

        /// <summary>
        /// The drawing areas are first sized when the graph area is initialized; later sizes come
        /// from UserControl_SizeChanged.
        /// </summary>
        private void GraphArea_Initialized(object sender, EventArgs e)
        {
            InitGraphDrawAreas();
        }

        private void GraphArea_SizeChanged(object sender, SizeChangedEventArgs e)
        {

        }


        private bool _designMode;
        /// <summary>
        /// True while a hover callout is shown; DrawGraph rebuilds the callout only in this state,
        /// and DrawOverlay(-1) clears the layer only when it is set.
        /// </summary>
        private bool _overlayActive;

        /// <summary>
        /// Set while the left button drags the horizontal or vertical scroll strip; they switch
        /// MouseMove to range-scaled panning and draw the strip with the drag brush.
        /// </summary>
        private bool _hScrollDrag;
        private bool _vScrollDrag;

        /// <summary>
        /// Set by collection changes so the next CalculateScales rebuilds every scaled point even
        /// with unchanged scales; cleared there.
        /// </summary>
        bool _rescaleRequired;


        private GraphCanvas _graphCanvas;

        /// <summary>
        /// Series lines and markers; the background visual holds grid, labels and strips, and the
        /// overlay visual holds either the hover callout or the zoom box.
        /// </summary>
        private DrawingVisual _graphImage;
        private DrawingVisual _graphImageBackground;
        private DrawingVisual _graphImageOverlay;
        private Rect _graphBackgroundRect;
        private Pen _graphPenPoints;

        private Pen _graphPenLine;
        private Pen _graphPenChrome;
        private Pen _graphPenGridLine;
        private Pen _graphPenOverlayLine;
        private Pen _penZoomBox;
        private RectangleGeometry _graphGraphAreaClip;//the clipping area for the plot area
        private RectangleGeometry _graphFullAreaClip;
        private Point[] _graphScaledPoints;

        /// <summary>
        /// Current view bounds in data units. They equal the rounded data bounds while autoscaling
        /// and are otherwise set by zoom, pan, animation or the MinX..MaxY properties.
        /// </summary>
        private double _graphMinY, _graphMaxY, _graphMinX, _graphMaxX;

        private double _controlActualWidth;
        private double _controlActualHeight;
        /// <summary>
        /// Bounds over all visible series after rounding in CalculateScales; they limit panning and
        /// give the full range for the scroll strips.
        /// </summary>
        private double _dataMaxX, _dataMaxY, _dataMinX, _dataMinY;
        private double _graphWidth;
        private double _graphHeight;
        /// <summary>
        /// Pixels per data unit on each axis: plot size divided by view range.
        /// </summary>
        private double _graphScaleY;
        private double _graphScaleX;

        /// <summary>
        /// Reusable buffer of screen points for one series at a time during DrawGraphData.
        /// </summary>
        private List<Point> _drawPointsList;
        private Point[] _drawnPoints;
        private int[] _drawPointsSeries;

        private DateTime _graphEndTime;

        System.Threading.Timer _redrawTimer;

        #region ZoomBox
        private bool _zoomBoxActive;
        private double _zoomBoxClickX, _zoomBoxClickY;
        private Rect _zoomBoxRect;
        private Rect _zoomBoxIconRect;
        private ImageSource _zoomBoxIcon;
        private double _zoomToMinX, _zoomToMaxX, _zoomFromMinX, _zoomFromMaxX;
        private double _zoomToMinY, _zoomToMaxY, _zoomFromMinY, _zoomFromMaxY;
        /// <summary>
        /// Count of box zooms taken; 0 means the full data view, where a left press starts a zoom
        /// box instead of a pan and a finished animation turns autoscale back on.
        /// </summary>
        private int _zoomLevel;
        /// <summary>
        /// Set once the view moved during the current pan, so the release is not taken as a click
        /// that zooms out.
        /// </summary>
        private bool _zoomPanned;

        private DispatcherTimer _zoomAnimTimer;
        private Stopwatch _zoomAnimTime;
        const int ZOOM_ANIM_TIME = 400;
        public RenderTargetBitmap _zoomPreview;
        #endregion

 
        /// <summary>
        /// True from a left press while zoomed until release or leaving the control; MouseMove then
        /// pans instead of hovering.
        /// </summary>
        bool _zoomPanActive;

        FormattedText _xAxisLabel;
        FormattedText _yAxisLabel;


        private ObservableCollection<GraphDataSeries> _graphData;

        /// <summary>
        /// Width of the time-mode X range in seconds; CalculateScales sets the data X range to
        /// -(seconds + 1)..0.
        /// </summary>
        public TimeSpan GraphTimeSpan;

        
        /// <summary>
        /// Full synchronous redraw on the calling thread, which must own the visuals. Scales come
        /// first because both layers read them; an active callout is rebuilt for the last mouse
        /// position since its point may have moved.
        /// </summary>
        void DrawGraph()
        {

            CalculateScales();

            DrawGraphBackground();
            DrawGraphData();

            if (_overlayActive)
                DrawOverlay(FindNear(mousePos));

        }



        /// <summary>
        /// Finds the bounds of the visible series, rounds them, resets the view to them when
        /// autoscaling, and derives the pixel scales. Scaled points are data values times scale
        /// without the view minimum subtracted; DrawGraphData subtracts it later, so a pan, which
        /// keeps the scales, reuses every point.
        /// </summary>
        private void CalculateScales()
        {
            var oldYScale = _graphScaleY;
            var oldXScale = _graphScaleX;

            int num_data = _graphData.Count;

            _dataMinY = Double.MaxValue;
            _dataMaxY = Double.MinValue;
            _dataMinX = Double.MaxValue;
            _dataMaxX = Double.MinValue;

            // Per-series summaries are gathered in parallel into separate slots and merged
            // serially, so the shared bound fields are written by one thread only. Invisible
            // series leave default slots that the merge skips.
            GraphDataSeries.ScaleDataStruct[] sd=new GraphDataSeries.ScaleDataStruct[num_data];

            Parallel.For(0, num_data, i =>
            {
                if (_graphData[i].Visible)
                {
                    sd[i] = _graphData[i].GetDataInfo();
                }

            });

            for (int i = 0; i < num_data; i++)
            {
                if (_graphData[i].Visible)
                {
                  
                    if (sd[i].MinY < _dataMinY) _dataMinY = sd[i].MinY;
                    if (sd[i].MinX < _dataMinX) _dataMinX = sd[i].MinX;
                    if (sd[i].MaxY > _dataMaxY) _dataMaxY = sd[i].MaxY;
                    if (sd[i].MaxX > _dataMaxX ) _dataMaxX = sd[i].MaxX;
                }
            }

            // The data bounds are left at their MaxValue/MinValue sentinels when there are no
            // visible series. The method returns before scales are recomputed, so the previous
            // view remains.
            if (!_graphData.Any(g => g.Visible)) return;

            // In time mode X bounds ignore the data and span the time window ending at zero; a 60
            // second span gives -61..0.
            if (TimeMode)
            {
                _dataMaxX = 0;
                _dataMinX = -(GraphTimeSpan.TotalSeconds + 1);
            }



            // Data X bounds are rounded out to integers (time mode keeps its truncated minimum) and
            // span at least 1. Y is truncated to integers and widened by about 1 on each side. For
            // example, Y data in 3.4..7.8 becomes 2..8.
            _dataMinX = TimeMode ? (int)_dataMinX : Math.Floor(_dataMinX);
            _dataMaxX = Math.Max(Math.Ceiling(_dataMaxX), _dataMinX + 1);
            _dataMinY = (int)(_dataMinY - 1);
            _dataMaxY = (int)(_dataMaxY + 1);

            // If the view reaches outside the new data bounds, for instance after data was removed
            // or a bound was set too wide, autoscale is forced on and the view refit.
            if (_graphMinX < _dataMinX | _graphMinY < _dataMinY | _graphMaxX > _dataMaxX | _graphMaxY > _dataMaxY) _autoScale = true;


            // The view is reset to the data bounds only when autoscaling; otherwise the zoomed,
            // panned or explicitly set bounds are kept. A finished zoom-out turns autoscale back
            // on.
            if (_autoScale)
            {
                //reset flag
                _zoomLevel = 0;

                _graphMinX = (int)_dataMinX;
                _graphMaxX = (int)_dataMaxX;
                _graphMinY = (int)_dataMinY;
                _graphMaxY = (int)_dataMaxY;

            }

            // A 160 pixel plot showing Y 2..8 gives 160 / 6, about 26.7 pixels per unit.
            _graphScaleY = _graphHeight / (_graphMaxY - _graphMinY);
            _graphScaleX = _graphWidth / (_graphMaxX - _graphMinX);



            // Scaled points are reused when both scales are unchanged, no rescale was requested
            // and no series reports new data.
            var skipPoints = false;

            if (oldXScale == _graphScaleX && oldYScale == _graphScaleY)
            {
                skipPoints = true;

            }

            if (_rescaleRequired)
            {
                _rescaleRequired = false;
                skipPoints = false;
            }

            // NewData flags are only checked and cleared on this path; when the scales changed,
            // points are rebuilt anyway and the flags stay set until a later draw with unchanged
            // scales.
            if (skipPoints)
            {
                for (int i = 0; i < num_data; i++)
                {
                    if (_graphData[i].DrawData.NewData)
                    {
                        _graphData[i].DrawData.NewData = false;
                        skipPoints = false;
                    }
                }
            }

            if (!skipPoints)
            {
                for (int j = 0; j < num_data; j++)
                {
                    if (_graphData[j].Visible)
                    {
                        int numitems = _graphData[j].SeriesData.Count;

                        // Reallocated only when the point count changes; otherwise overwritten in
                        // place.
                        if (_graphData[j].DrawData.ScaledPoints == null || _graphData[j].DrawData.ScaledPoints.Length != numitems)
                        {
                            _graphData[j].DrawData.ScaledPoints = new Point[numitems];

                        }


                        for (int i = 0; i < numitems; i++)
                        {
                            // In time mode X is the point time in seconds, DateTime ticks of 100
                            // ns divided by 10,000,000, times the X scale; the shift relative to
                            // the end time happens in DrawGraphData.
                            _graphData[j].DrawData.ScaledPoints[i].Y = (_graphData[j].SeriesData[i].Y * _graphScaleY);
                            if (TimeMode)
                                _graphData[j].DrawData.ScaledPoints[i].X = ((_graphData[j].SeriesData[i].PointTime.Ticks / 10000000.0) * _graphScaleX);
                            else
                                _graphData[j].DrawData.ScaledPoints[i].X = (_graphData[j].SeriesData[i].X * _graphScaleX);
                        }
                    }

                }

            }

        }


        /// <summary>
        /// Renders background, grid lines with value labels, scroll strips and axis labels into the
        /// background layer, using the bounds and scales from the last CalculateScales.
        /// </summary>
        void DrawGraphBackground()
        {
            if ((_graphImageBackground == null)) return;

            using (DrawingContext dc = _graphImageBackground.RenderOpen())
            {
                dc.PushClip(_graphFullAreaClip);

                dc.DrawRectangle(_graphBrushBackground, null, _graphBackgroundRect);

                // Y grid step: a sixth of the view range rounded to a multiple of its nearest
                // power of ten. For Y 0..120 the sixth is 20, log10 20 rounds to 1, so the power
                // is 10 and the step 2 * 10 = 20; Y 2..8 gives a step of 1. A zero result falls
                // back to the power.
                double range = _graphMaxY - _graphMinY;

                range = range / 6;

                double valueScale = 1;
                valueScale = Math.Pow(10, Math.Round(Math.Log10(range), 0));

                double gridNumberY = valueScale * ((Int32)(range / valueScale + 0.5));

                if (gridNumberY == 0) gridNumberY = valueScale;

                // X step uses fixed factors instead: the sixth of the range is rounded to a
                // multiple of 1 below 5, of 2 below 50, of 5 otherwise. For X 0..60 the sixth is
                // 10 and the step 2 * (int)5.5 = 10. A zero step becomes 1.
                range = _graphMaxX - _graphMinX;
                range = range / 6;
                valueScale = 1;

                if (range < 5)
                    valueScale = 1;
                else
                    if (range < 50)
                        valueScale = 2;
                    else
                        valueScale = 5;

                double gridNumberX = valueScale * ((Int32)(range / valueScale + 0.5));

                if (gridNumberX == 0) gridNumberX = 1;

                Point a1 = new Point(0, 0);
                Point a2 = new Point(0, 0);
                Point t1 = new Point(0, 0);

                double curval = 0;

                // Numbering starts at the step multiple found by truncating the view minimum
                // toward zero, and the offset is that gap in pixels, so lines fall on round
                // values. With MinY 2.5 and step 1, ystart is 2 and the first drawn line, labelled
                // 3.0, sits 0.5 units above the plot bottom.
                double ystart = gridNumberY * ((Int32)(_graphMinY / gridNumberY));
                double yoffset = ((_graphMinY - Math.Round(ystart, 1)) * _graphScaleY);

                double xstart = gridNumberX * ((Int32)(_graphMinX / gridNumberX));
                double xoffset = ((_graphMinX - Math.Round(xstart, 1)) * _graphScaleX);


                // Up to ten lines per axis are tried and those outside the plot skipped. Y
                // positions are measured upward from the bottom border, so a line is kept only
                // above the bottom and below the top border.
                for (int i = 0; i < 10; i++)
                {
                    curval = (i * gridNumberY);
                    double ax = (_graphLeftBorder - 2);
                    double ay = (curval * _graphScaleY) - yoffset;
                    double bx = _controlActualWidth - (_graphRightBorder);
                    double by = ay;

                    if (ay > 0)
                    {
                        ay = (_controlActualHeight - (_graphBottomBorder)) - ay;
                        by = ay;
                        if (ay > (_graphTopBorder))
                        {
                            a1.X = ax;
                            a1.Y = ay;
                            a2.X = bx;
                            a2.Y = by;
                            dc.DrawLine(_graphPenGridLine, a1, a2);

                            // One decimal, right-aligned 5 pixels left of the plot and centred
                            // vertically on the line.
                            FormattedText yLabel = new FormattedText((curval + ystart).ToString("f1"), CultureInfo.CurrentUICulture, System.Windows.FlowDirection.LeftToRight, _graphAxisFont, 13, _graphBrushChrome);
                            t1.X = _graphLeftBorder - yLabel.Width - 5;
                            t1.Y = ay - (yLabel.Height / 2);
                            dc.DrawText(yLabel, t1);
                        }

                    }

                    // X lines follow the same scheme, shifted by the left border and kept only
                    // left of the right border; labels are centred under each line just below the
                    // plot.
                    curval = (i * gridNumberX);
                    ax = (curval * _graphScaleX) - xoffset;
                    if (ax > 0)
                    {
                        ax += _graphLeftBorder;
                        if (ax < _controlActualWidth - (_graphRightBorder))
                        {
                            ay = (_controlActualHeight - (_graphBottomBorder));
                            bx = ax;
                            by = _graphTopBorder;
                            a1.X = ax;
                            a1.Y = ay;
                            a2.X = bx;
                            a2.Y = by;
                            dc.DrawLine(_graphPenGridLine, a1, a2);
                            string sLabel = "";
                            if (TimeMode)
                            {
                                // In time mode the X values are seconds relative to the end time,
                                // mostly negative, so each label is the clock time of GraphEndTime
                                // plus that offset.
                                sLabel = _graphEndTime.AddSeconds(curval + xstart).ToLongTimeString();
                            }
                            else
                            {
                                sLabel = (curval + xstart).ToString("f1");

                            }
                            FormattedText xLabel = new FormattedText(sLabel, CultureInfo.CurrentUICulture, System.Windows.FlowDirection.LeftToRight, _graphAxisFont, 13, _graphBrushChrome);
                            t1.X = ax - xLabel.Width / 2;
                            t1.Y = ay + 1;
                            dc.DrawText(xLabel, t1);
                        }
                    }
                }

                // Vertical strip: the data Y range is mapped onto the plot height and the strip
                // covers the part in view. For data 0..100, view 25..75, a 200 pixel plot and top
                // border 5, the scale is 2 and the strip runs from y 55 to 155.
                double scale = _graphHeight / (_dataMaxY - _dataMinY);
                double y, startY, endY;

                y = (_graphTopBorder) + (((_dataMaxY) - (_graphMaxY)) * scale);
                startY = (_graphTopBorder) + (((_dataMaxY) - (_graphMinY)) * scale);
                dc.DrawRectangle(_vScrollDrag ? _brushScrollMarkerDrag : _brushScrollMarker, null, new Rect(_graphLeftBorder - _scrollBarWidth, y, _scrollBarWidth, startY - y));

                // The horizontal strip maps X the same way below the plot; y and startY hold its
                // left and right x positions here.
                scale = _graphWidth / (_dataMaxX - _dataMinX);
                y = ((_graphLeftBorder) + ((_graphMinX - _dataMinX) * scale));
                startY = ((_graphLeftBorder) + ((_graphMaxX - _dataMinX) * scale));

                dc.DrawRectangle(_hScrollDrag ? _brushScrollMarkerDrag : _brushScrollMarker, null, new Rect(y, (_controlActualHeight - _graphBottomBorder), startY - y, _scrollBarWidth));

                if (_xAxisLabel != null)
                {
                    // Centred horizontally near the bottom edge of the control.
                    a1.X = _controlActualWidth / 2 - _xAxisLabel.Width / 2;
                    a1.Y = _controlActualHeight - _xAxisLabel.Height * 1.2;
                    dc.DrawText(_xAxisLabel, a1);
                }

                if (_yAxisLabel != null)
                {
                    // The Y label is rotated -90 degrees about a point on the left edge near
                    // mid-height, so it reads bottom to top; that point's height also depends on
                    // the X label's height.
                    a1.X = 0;
                    a1.Y = _controlActualHeight / 2 + _xAxisLabel.Height / 2;
                    dc.PushTransform(new RotateTransform(-90, a1.X, a1.Y));

                    dc.DrawText(_yAxisLabel, a1);
                }
            }
        }


        List<int> _drawnPointsIndexList = new List<int>();

        /// <summary>
        /// Maps each visible series' scaled points to screen positions, drops points landing within
        /// a few pixels of the previous kept one, and draws the line and a marker per kept point.
        /// Per series it stores the kept screen points and their SeriesData indices, which FindNear
        /// and DrawOverlay use for hover.
        /// </summary>
        void DrawGraphData()
        {
            // With these offsets, screen x = left border + (X - MinX) * scaleX and screen y =
            // control height - bottom border - (Y - MinY) * scaleY, so larger Y values are higher.
            double xoffset = _graphScaleX * _graphMinX;
            double yoffset = _graphScaleY * _graphMinY;

            // In time mode x = left border + plot width + (t - end time - MaxX) * scaleX, so the
            // right edge shows end time + MaxX seconds; with the autoscaled MaxX of 0 a point at
            // GraphEndTime sits on the right edge.
            if (TimeMode)
                xoffset = -(_graphEndTime.Ticks / 10000000.0) * _graphScaleX - _graphScaleX * _graphMaxX;



            using (DrawingContext dc = _graphImage.RenderOpen())
            {
                dc.PushClip(_graphGraphAreaClip);

                int num_data = _graphData.Count;
                for (int g = 0; g < num_data; g++)
                {
                    if (_graphData[g].Visible)
                    {
                        _drawPointsList.Clear();

                        _drawnPointsIndexList.Clear();
                        // skip stays true until the first point inside the control is found;
                        // skipcheck marks that a point right of the control was reached.
                        bool skip = true;
                        bool skipcheck = false;

                        // num_points is the last index, not the count. Series with fewer than two
                        // points are not drawn at all, and the main loop stops one short so that
                        // the step after the loop can add the final point.
                        int num_points = _graphData[g].DrawData.ScaledPoints.Length - 1;

                        if (num_points < 1) continue;

                        // Index where drawing starts; stays 0 when the first point is already
                        // visible.
                        _graphData[g].DrawData.FirstDrawn = 0;

                        // Look-ahead window for thinning: last index divided by the number of 8
                        // pixel columns, at least 4. For 10,000 points on an 800 pixel plot that
                        // is 9999 / 100 = 99.
                        int skip_points = num_points / Math.Max(1, (int)(_graphWidth / 8));
                        if (skip_points < 4)
                            skip_points = 4;

                        StreamGeometry markerGeometry = new StreamGeometry();
                        using (System.Windows.Media.StreamGeometryContext ctx = markerGeometry.Open())
                        {
                            for (int j = 0; j < num_points; j++)
                            {
                                double xpos = 0;
                                if (TimeMode)
                                {
                                    xpos = _graphLeftBorder + _graphWidth + (xoffset + _graphData[g].DrawData.ScaledPoints[j].X);
                                    // Points left of the visible area are passed over; when the
                                    // first visible one is found the walk steps back one index so
                                    // the line enters from the point just off screen.
                                    if (skip)
                                        if (xpos < _controlActualWidth && xpos > 0)
                                        {
                                            skip = false;
                                            if (j > 0)
                                            {
                                                j -= 1;
                                                xpos = _graphLeftBorder + _graphWidth + (xoffset + _graphData[g].DrawData.ScaledPoints[j].X);
                                                _graphData[g].DrawData.FirstDrawn = j;
                                            }
                                        }
                                        else
                                            continue;
                                }
                                else
                                {
                                    xpos = (_graphData[g].DrawData.ScaledPoints[j].X + (_graphLeftBorder) - xoffset);

                                    if (skip)
                                        if (xpos > 0)
                                        {
                                            skip = false;
                                            if (j > 0)
                                            {
                                                j -= 1;
                                                xpos = (_graphData[g].DrawData.ScaledPoints[j].X + (_graphLeftBorder)-xoffset);
                                                _graphData[g].DrawData.FirstDrawn = j;
                                            }
                                        }
                                        else
                                            continue;

                                    // In value mode the walk ends after drawing the first point
                                    // past the right edge of the control; in time mode all later
                                    // points are walked.
                                    if (xpos > _controlActualWidth)
                                        skipcheck = true;

                                }

                                double ypos = _controlActualHeight - (_graphBottomBorder) - _graphData[g].DrawData.ScaledPoints[j].Y + yoffset;

                                int oldj = j;

                                double xpos2 = 0, ypos2 = 0;

                                // Looks ahead while following points stay within 4 pixels in both
                                // x and y; oldj ends on the last such point, so after j = oldj and
                                // the loop increment the next drawn point is the first that moved
                                // farther. With a window of 4 at most two points in a row are
                                // dropped.
                                for (int k = 1; k < skip_points; k++)
                                {
                                    if (j + k > num_points) break;
                                    xpos2 = (_graphData[g].DrawData.ScaledPoints[j + k].X + (_graphLeftBorder) - xoffset);
                                    if (TimeMode)
                                    {
                                        xpos2 = _graphLeftBorder + _graphWidth + (xoffset + _graphData[g].DrawData.ScaledPoints[j + k].X);

                                    }
                                    ypos2 = _controlActualHeight - _graphBottomBorder - _graphData[g].DrawData.ScaledPoints[j + k].Y + yoffset;
                                    oldj = j + k - 1;

                                    if (Math.Abs(xpos2 - xpos) > 4 || Math.Abs(ypos2 - ypos) > 4)
                                    {
                                        break;
                                    }
                                }
                                // The screen point and its SeriesData index are stored at matching
                                // positions.
                                _drawPointsList.Add(new Point(xpos, ypos));
                                _drawnPointsIndexList.Add(j);

                               
                                // An open figure from the top-left corner through bottom-right,
                                // centre, top-right and bottom-left strokes an X without fill.
                                if (UseCrossMarkers)
                                {
                                    System.Windows.Point[] path = { new Point(xpos + _graphMarkerSize, ypos + _graphMarkerSize),
                                                new Point(xpos, ypos),
                                                new Point(xpos + _graphMarkerSize, ypos - _graphMarkerSize),
                                                new Point(xpos - _graphMarkerSize, ypos + _graphMarkerSize)};
                                    ctx.BeginFigure(new Point(xpos - _graphMarkerSize, ypos - _graphMarkerSize), false, false);
                                    ctx.PolyLineTo(path, true, true);
                                }
                                else
                                {


                                    // Otherwise a closed, filled square of side twice the marker
                                    // size, centred on the point.
                                    ctx.BeginFigure(new Point(xpos - _graphMarkerSize, ypos - _graphMarkerSize), true, true);
                                    System.Windows.Point[] path =  { new Point(xpos + _graphMarkerSize, ypos - _graphMarkerSize),
                                        new Point(xpos + _graphMarkerSize, ypos + _graphMarkerSize),
                                        new Point(xpos - _graphMarkerSize, ypos + _graphMarkerSize)
                                    };
                                    ctx.PolyLineTo(path, false, false);
                                }

                                // The point past the right edge is drawn, then skip is set so the
                                // final-point step below does not run for this series.
                                if (skipcheck)
                                {
                                    skip = true;
                                    break;
                                }
                                j = oldj;
                            }

                            // The series' last point is added whenever a visible point was found
                            // and the walk did not stop past the right edge, because the main loop
                            // ends one index short and thinning may skip past it.
                            if (!skip)
                            {
                                double xpos = _graphData[g].DrawData.ScaledPoints[_graphData[g].DrawData.ScaledPoints.Length - 1].X + (_graphLeftBorder) - xoffset;
                                if (TimeMode)
                                {
                                    xpos = _graphLeftBorder + _graphWidth + (xoffset + _graphData[g].DrawData.ScaledPoints[_graphData[g].DrawData.ScaledPoints.Length - 1].X);
                                }

                                double ypos = _controlActualHeight - (_graphBottomBorder) - _graphData[g].DrawData.ScaledPoints[_graphData[g].DrawData.ScaledPoints.Length - 1].Y + yoffset;


                                _drawPointsList.Add(new Point(xpos, ypos));
                                _drawnPointsIndexList.Add(_graphData[g].DrawData.ScaledPoints.Length - 1);



                                if (UseCrossMarkers)
                                {
                                    System.Windows.Point[] path = { new Point(xpos + _graphMarkerSize, ypos + _graphMarkerSize),
                                                new Point(xpos, ypos),
                                                new Point(xpos + _graphMarkerSize, ypos - _graphMarkerSize),
                                                new Point(xpos - _graphMarkerSize, ypos + _graphMarkerSize)};
                                    ctx.BeginFigure(new Point(xpos - _graphMarkerSize, ypos - _graphMarkerSize), false, false);
                                    ctx.PolyLineTo(path, true, true);

                                }
                                else
                                {
                                    ctx.BeginFigure(new Point(xpos - _graphMarkerSize, ypos - _graphMarkerSize), true, true);

                                    System.Windows.Point[] path = { new Point(xpos + _graphMarkerSize, ypos - _graphMarkerSize),
                                        new Point(xpos + _graphMarkerSize, ypos + _graphMarkerSize),
                                        new Point(xpos - _graphMarkerSize, ypos + _graphMarkerSize)
                                    };
                                    ctx.PolyLineTo(path, false, false);
                                }
                            }
                        }

                        // Stored per series so hover lookup works without redrawing;
                        // DrawIndices[i] is the SeriesData index of DrawnPoints[i].
                        _graphData[g].DrawData.DrawnPoints = _drawPointsList.ToArray();


                    
                        _graphData[g].DrawData.DrawIndices = _drawnPointsIndexList.ToArray();
                        StreamGeometry lineGeometry = new StreamGeometry();

                        // The line is one open, stroked polyline through the kept points in order,
                        // drawn with the series' pen.
                        if (_graphData[g].DrawData.DrawnPoints.Length != 0)
                        {
                            using (System.Windows.Media.StreamGeometryContext ctx = lineGeometry.Open())
                            {
                                ctx.BeginFigure(_graphData[g].DrawData.DrawnPoints[0], false, false);

                                ctx.PolyLineTo(_graphData[g].DrawData.DrawnPoints, true, true);

                            }

                            dc.DrawGeometry(null, _graphData[g].LinePen, lineGeometry);
                        }
                        // Markers are drawn after the line so they sit on top.
                        dc.DrawGeometry(_graphData[g].MarkerBrush, _graphData[g].MarkerPen, markerGeometry);
                    }


                }

                // Removes the plot clip pushed at the start.
                dc.Pop();
                dc.Close();
            }
            // In the designer a sample callout is shown at the middle kept point of the first
            // series when it has more than two.
            if (_designMode && _graphData.Count > 0)
                if (_graphData[0].DrawData.DrawnPoints.Length > 2)
                {
                    nearSeries = 0;
                    DrawOverlay(_graphData[0].DrawData.DrawnPoints.Length / 2);
                }

        }


        /// <summary>
        /// A resize updates the plot rectangle and clips and redraws at once.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            InitGraphDrawAreas();
            DrawGraph();

        }


        /// <summary>
        /// inSearch blocks re-entry into FindNear; nearSeries is the series of the last hit and is
        /// read by DrawOverlay, so FindNear must run before its result is passed to DrawOverlay.
        /// </summary>
        bool inSearch;
        int nearSeries;

        /// <summary>
        /// Returns the index into the nearest series' DrawnPoints of the kept point closest to csr,
        /// or -1 with no series, during a running search, or when the closest point is more than 2
        /// * marker size + 1 pixels away, 7 with the default size 3. Uses screen points from the
        /// last DrawGraphData.
        /// </summary>
        private int FindNear(Point csr)
        {


            if (inSearch) return -1;
            if (_graphData == null) return -1;
            if (_graphData.Count == 0) return -1;

            inSearch = true;

            double[] NearDist = new double[_graphData.Count];
            int[] NearIndex = new int[_graphData.Count];

            double lim = 3 * (_graphMarkerSize) + 1;

            double cx = csr.X, cy = csr.Y;
                      
                 // Each series is searched in parallel and writes only its own slots; invisible or
                 // undrawn series keep MaxValue and cannot win.
                 Parallel.For(0, _graphData.Count, j =>
                                    {

                

                NearDist[j] = Double.MaxValue;
                NearIndex[j] = -1;
                if (!_graphData[j].Visible)
                {

                    return;
                }
                double cDist = Double.MaxValue;


                if (_graphData[j].DrawData.DrawnPoints == null) return;

                // Scanning from the end with a strict comparison keeps the highest index among
                // equally close points.
                for (int i = _graphData[j].DrawData.DrawnPoints.Length - 1; i > -1; i--)
                {
                    double tx = cx - _graphData[j].DrawData.DrawnPoints[i].X, ty = cy - _graphData[j].DrawData.DrawnPoints[i].Y;
                    if (tx > lim || ty > lim) continue;

                    // Squared distances are compared; the root is taken once for the final
                    // distance test.
                    double dist = Math.Pow(tx, 2) + Math.Pow(ty, 2);

                    if (dist < cDist)
                    {
                        cDist = dist;
                        NearIndex[j] = i;

                        NearDist[j] = dist;
                    }
                }
            });


                double nd = Double.MaxValue;
                int ni = -1;

                // The closest series wins, the lower index on ties; nearSeries changes only when
                // some series had a candidate.
                for (int i = 0; i < _graphData.Count; i++)
                {
                    if (NearDist[i] < nd)
                    {
                        nd = NearDist[i];
                        ni = NearIndex[i];
                        nearSeries = i;
                    }
                }

                inSearch = false;

                if (Math.Sqrt(nd) > 2 * (_graphMarkerSize) + 1)
                    return -1;

                return ni;




            }


        /// <summary>
        /// Draws the hover callout for kept point DataIndex of nearSeries: a square around the
        /// point, a short leader and a boxed label with the series name and the point's X or time
        /// and Y value; -1 clears a shown callout. Drawing replaces the whole overlay layer,
        /// erasing any zoom box.
        /// </summary>
        private void DrawOverlay(int DataIndex)
        {
            if (DataIndex == -1)
            {
                if (_overlayActive)
                {
                    // Opening the layer and closing it without drawing leaves it empty.
                    using (DrawingContext dc = _graphImageOverlay.RenderOpen())
                    {

                    }
                    _overlayActive = false;
                }
                return;
            }

            using (DrawingContext dc = _graphImageOverlay.RenderOpen())
            {

                double x = _graphData[nearSeries].DrawData.DrawnPoints[DataIndex].X, y = _graphData[nearSeries].DrawData.DrawnPoints[DataIndex].Y;
                double ox = x - (_graphMarkerSize), oy = y - (_graphMarkerSize);

                dc.DrawRectangle(null, _graphPenOverlayLine, new Rect(ox, oy, 2 * (_graphMarkerSize), 2 * (_graphMarkerSize)));

                string s = null;
                // The kept point is mapped back to SeriesData so exact values are shown. If that
                // index no longer exists, for example after points were removed since the last
                // draw, only the highlight square is drawn and the active flag is left as it was.
                int n = _graphData[nearSeries].DrawData.DrawIndices[DataIndex];
                if (_graphData[nearSeries].SeriesData.Count <= 0) return;
                if (_graphData[nearSeries].SeriesData.Count <= n) return;
                y = _graphData[nearSeries].SeriesData[n].Y;
                if (TimeMode)
                {
                    s = " " + _graphData[nearSeries].SeriesName + " \n " + _graphData[nearSeries].SeriesData[n].PointTime.ToLongTimeString() + ", " + y.ToString("f1") + " ";
                }
                else
                {
                    x = _graphData[nearSeries].SeriesData[n].X;
                    s = " " + _graphData[nearSeries].SeriesName + " \n " + x.ToString("f1") + ", " + y.ToString("f1") + " ";
                }


                FormattedText ft = new FormattedText(s, CultureInfo.CurrentUICulture, System.Windows.FlowDirection.LeftToRight, _graphAxisFont, 14, _graphBrushOverlayText);

// If there's no room for the overlay to the left of the point, move it to the right; if there's no room above it, move it down.
                Rect r;
                Rect textrect;
                Point StartPoint;
                Point MidPoint;
                Point TextPoint;

                // By default the label sits up and left: the leader runs 5 pixels up-left from the
                // square's corner and the box ends there. When the box would cross the left edge
                // it is placed up and right of the square instead.
                if ((ox - 5 - ft.WidthIncludingTrailingWhitespace) < 0)
                {
                   
                    StartPoint = new Point(ox + 2 * (_graphMarkerSize), oy);
                    MidPoint = new Point(StartPoint.X + 5, StartPoint.Y - 5);
                    TextPoint = new Point(MidPoint.X, MidPoint.Y - ft.Height);
                  
                    r = new Rect(TextPoint.X, TextPoint.Y, ft.WidthIncludingTrailingWhitespace, ft.Height);
                    textrect = new Rect(r.X+3, r.Y+3, r.Width, r.Height);
                   
                }
                else
                {
                    StartPoint = new Point(ox, oy);
                    MidPoint = new Point(ox - 5, oy - 5);
                    TextPoint = new Point(MidPoint.X - ft.WidthIncludingTrailingWhitespace, MidPoint.Y - ft.Height);
                    r = new Rect(TextPoint.X, TextPoint.Y, ft.WidthIncludingTrailingWhitespace, ft.Height);
                    textrect = new Rect(r.X + 3, r.Y + 3, r.Width, r.Height);
                }

                if (((oy - 5 - ft.Height)) < 0)
                {
                    StartPoint.Y = StartPoint.Y + 2 * (_graphMarkerSize);
                    MidPoint.Y = StartPoint.Y + 5;
                    TextPoint.Y = MidPoint.Y;
                    r.Y = MidPoint.Y;
                    textrect.Y = MidPoint.Y + 3;
                }
                // A translucent black rectangle offset 3 pixels acts as a shadow; leader, filled
                // box and text are drawn over it.
                dc.DrawRectangle(new SolidColorBrush(Color.FromArgb(192, 0, 0, 0)), null, textrect);
                dc.DrawLine(_graphPenOverlayLine, StartPoint, MidPoint);
                dc.DrawRectangle(_graphBrushOverlayFill,_graphPenOverlayLine, r);
                dc.DrawText(ft, TextPoint);
            }
            _overlayActive = true;
        }

        /// <summary>
        /// Draws the zoom box and icon into the overlay while a box is active, otherwise clears
        /// that layer; the overlay opacity set by the animation applies.
        /// </summary>
        private void DrawZoomBox()
        {
            if (_zoomBoxActive)
            {
                using (DrawingContext dc = _graphImageOverlay.RenderOpen())
                {
                    dc.DrawRectangle(_brushZoomBoxFill, _penZoomBox, _zoomBoxRect);
                    dc.DrawImage(_zoomBoxIcon, _zoomBoxIconRect);
                }
            }
            else
            {
                using (DrawingContext dc = _graphImageOverlay.RenderOpen())
                {

                }
            }
        }


        /// <summary>
        /// Routes movement to one of three modes: sizing the zoom box, panning the zoomed view, or
        /// hovering to show the nearest point's callout.
        /// </summary>
        private void UserControl_MouseMove(object sender, System.Windows.Input.MouseEventArgs e)
        {
            var csr = e.GetPosition(this);
           
            // Stored so DrawGraph can rebuild the callout for the current position.
            mousePos = csr;
            if (_zoomBoxActive)
            {
                // The box is left alone while a zoom animation runs, since the animation
                // recomputes it.
                if (_zoomAnimTimer.IsEnabled) return;

                
                // The rectangle spans from the press point to the cursor in any direction.
                _zoomBoxRect.X = Math.Min(_zoomBoxClickX, csr.X);
                _zoomBoxRect.Y = Math.Min(_zoomBoxClickY, csr.Y);
                _zoomBoxRect.Width = Math.Abs(csr.X - _zoomBoxClickX);
                _zoomBoxRect.Height = Math.Abs(csr.Y - _zoomBoxClickY);
                _zoomBoxIconRect.X = _zoomBoxRect.X;
                _zoomBoxIconRect.Y = _zoomBoxRect.Y;
                DrawZoomBox();
            }
            else
            {
                if (_zoomPanActive)
                {
                    // Pixel movement since the last event, converted to data units of the current
                    // view.
                    double xdiff = (csr.X - _zoomBoxClickX) / _graphScaleX;
                    double ydiff = (csr.Y - _zoomBoxClickY) / _graphScaleY;

                    double xrange = _graphMaxX - _graphMinX;
                    double yrange = _graphMaxY - _graphMinY;

                    // On a strip the move is scaled to the full data range instead: scaleX * xdiff
                    // is the pixel move, divided by pixels per unit over the whole range. For data
                    // 0..1000 on a 500 pixel plot, 10 pixels shift the view by 20 units however
                    // far zoomed in.
                    if (_hScrollDrag)
                    {
                        double scale = _graphWidth / (_dataMaxX - _dataMinX);
                        _graphMaxX += (_graphScaleX * xdiff) / scale;
                        _graphMinX += (_graphScaleX * xdiff) / scale;
                    }
                    else
                     if (_vScrollDrag)
                    {
                        double scale = _graphHeight / (_dataMaxY - _dataMinY);
                        _graphMaxY -= (_graphScaleY * ydiff) / scale;
                        _graphMinY -= (_graphScaleY * ydiff) / scale;
                    }
                    else
                    {
                        // A plain drag moves the content with the cursor: X bounds go opposite to
                        // the move, Y bounds with it because screen y grows downward.
                        _graphMaxX -= xdiff;
                        _graphMinX -= xdiff;
                        _graphMaxY += ydiff;
                        _graphMinY += ydiff;
                    }
                    // The anchor moves to the cursor so each event applies only the latest step.
                    _zoomBoxClickX = csr.X;
                    _zoomBoxClickY = csr.Y;
                    _zoomPanned = true;
                    // The view is pushed back inside the data bounds keeping its width and height,
                    // so panning stops at the data edges.
                    if (_graphMaxX > _dataMaxX)
                    {
                        _graphMaxX = _dataMaxX;
                        _graphMinX = _graphMaxX - xrange;
                    }
                    if (_graphMinX < _dataMinX)
                    {
                        _graphMinX = _dataMinX;
                        _graphMaxX = _graphMinX + xrange;
                    }
                    if (_graphMaxY > _dataMaxY)
                    {
                        _graphMaxY = _dataMaxY;
                        _graphMinY = _graphMaxY - yrange;
                    }
                    if (_graphMinY < _dataMinY)
                    {
                        _graphMinY = _dataMinY;
                        _graphMaxY = _graphMinY + yrange;
                    }
                    // Unchanged scales mean the scaled points are reused by this redraw.
                    DrawGraph();
                }
                else
                {
                    int r = FindNear(csr);
                    DrawOverlay(r);
                }
            }
        }

        /// <summary>
        /// Leaving clears the hover callout and ends any pan or strip drag; a zoom box in progress
        /// stays active.
        /// </summary>
        private void UserControl_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            DrawOverlay(-1);
            if (_zoomPanActive)
            {
                _zoomPanActive = false;
                _hScrollDrag = false;
                _vScrollDrag = false;
            }
            

        }

        /// <summary>
        /// A right press always starts a zoom box at the cursor. A left press starts one only at
        /// zoom level 0; when zoomed and not autoscaling it starts a pan, marked as a strip drag if
        /// it lands on a scroll strip.
        /// </summary>
        private void UserControl_MouseDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {

            if (e.RightButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                _zoomBoxActive = true;
                _zoomBoxClickX = e.GetPosition(this).X;
                _zoomBoxClickY = e.GetPosition(this).Y;
                _zoomBoxRect = new Rect(_zoomBoxClickX, _zoomBoxClickY, 1, 1);
                _zoomBoxIconRect = new Rect(_zoomBoxClickX, _zoomBoxClickY, 30, 30);
            }

            if (e.LeftButton == System.Windows.Input.MouseButtonState.Pressed)
            {
                if (_zoomLevel == 0)
                {
                    _zoomBoxActive = true;
                    _zoomBoxClickX = e.GetPosition(this).X;
                    _zoomBoxClickY = e.GetPosition(this).Y;
                    _zoomBoxRect = new Rect(_zoomBoxClickX, _zoomBoxClickY, 1, 1);
                    _zoomBoxIconRect = new Rect(_zoomBoxClickX, _zoomBoxClickY, 30, 30);
                }
                else
                {
                    if (!_autoScale)
                    {
                        if (!_zoomBoxActive)
                        {
                            _zoomPanned = false;
                            _zoomPanActive = true;
                            // The callout is cleared because hovering is not tracked while
                            // panning.
                            DrawOverlay(-1);

                            _zoomBoxClickX = e.GetPosition(this).X;
                            _zoomBoxClickY = e.GetPosition(this).Y;

                            // The strip rectangles are computed as in DrawGraphBackground, so the
                            // hit test matches what is drawn.
                            double scale = _graphHeight / (_dataMaxY - _dataMinY);
                            double y, startY;
                            y = (_graphTopBorder) + (((_dataMaxY) - (_graphMaxY)) * scale);
                            startY = (_graphTopBorder) + (((_dataMaxY) - (_graphMinY)) * scale);
                            if ((_zoomBoxClickX >= _graphLeftBorder - _scrollBarWidth)
                                && (_zoomBoxClickX <= _graphLeftBorder)
                                && (_zoomBoxClickY >= y) && (_zoomBoxClickY <= startY))
                            {
                                _vScrollDrag = true;
                            }

                            scale = _graphWidth / (_dataMaxX - _dataMinX);
                            y = ((_graphLeftBorder) + ((_graphMinX - _dataMinX) * scale));
                            startY = ((_graphLeftBorder) + ((_graphMaxX - _dataMinX) * scale));


                            if ((_zoomBoxClickY >= _controlActualHeight - _graphBottomBorder)
                                && (_zoomBoxClickY <= _controlActualHeight - _graphBottomBorder + _scrollBarWidth)
                                && (_zoomBoxClickX >= y) && (_zoomBoxClickX <= startY))
                            {
                                _hScrollDrag = true;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Starts or restarts the animation from zero elapsed time with 5 ms ticks; callers set the
        /// from and to bounds first.
        /// </summary>
        private void StartZoomAnim()
        {
            if (_zoomAnimTimer == null)
            {
                _zoomAnimTimer = new DispatcherTimer();
                _zoomAnimTime = new Stopwatch();
                _zoomAnimTimer.Tick += _zoomAnimTimer_Tick;
            }
            _zoomAnimTimer.Interval = TimeSpan.FromMilliseconds(5);
            _zoomAnimTime.Reset();
            _zoomAnimTime.Start();
            _zoomAnimTimer.Start();
        }

        bool tanim = false;
        /// <summary>
        /// Moves the view bounds from the from values to the to values over ZOOM_ANIM_TIME
        /// milliseconds and redraws each tick; tanim blocks re-entry.
        /// </summary>
        void _zoomAnimTimer_Tick(object sender, EventArgs e)
        {
            if (tanim) return;
            tanim = true;
            bool animfinish = false;

            double ta = ((double)_zoomAnimTime.ElapsedMilliseconds / (double)ZOOM_ANIM_TIME);
            // Ease-out curve: at 200 ms ta is 0.5 and t about 0.707, so the view is already 71
            // percent of the way.
            double t = Math.Sin(ta * 3.141592 / 2);
            // Once 400 ms have passed the bounds snap to the target, the timers stop and the box
            // is cleared; after a zoom-out autoscale resumes so later data changes refit the view.
            if (ta >= 1)
            {
                t = 1;
                _zoomAnimTime.Stop();
                _zoomAnimTimer.Stop();
                _zoomBoxActive = false;
                if (_zoomLevel == 0) _autoScale = true;

                animfinish = true;
            }

            _graphMaxX = _zoomFromMaxX + t * (_zoomToMaxX - _zoomFromMaxX);
            _graphMinX = _zoomFromMinX + t * (_zoomToMinX - _zoomFromMinX);
            _graphMaxY = _zoomFromMaxY + t * (_zoomToMaxY - _zoomFromMaxY);
            _graphMinY = _zoomFromMinY + t * (_zoomToMinY - _zoomFromMinY);
            DrawGraph();

            // The box is recomputed from the target bounds in the current view's pixels, so it
            // grows toward the plot edges as the view nears the target while the overlay fades as
            // 1 - t; opacity returns to 1 at the end for later callouts.
            _zoomBoxRect.X = ((_zoomToMinX - _graphMinX) * _graphScaleX) + _graphLeftBorder;
            _zoomBoxRect.Width = ((_zoomToMaxX - _graphMinX) * _graphScaleX) + _graphLeftBorder - _zoomBoxRect.X;
            _zoomBoxRect.Y = _controlActualHeight - (((_zoomToMaxY - _graphMinY) * _graphScaleY) + _graphBottomBorder);
            _zoomBoxRect.Height = _controlActualHeight - (((_zoomToMinY - _graphMinY) * _graphScaleY) + _graphBottomBorder) - _zoomBoxRect.Y;
            DrawZoomBox();

            _graphImageOverlay.Opacity = 1 - t;
            if (animfinish) _graphImageOverlay.Opacity = 1;
            tanim = false;
        }

        /// <summary>
        /// Completes a zoom box or a pan. The first branch runs on any release while the right
        /// button is up, so it also completes a box started with the left button.
        /// </summary>
        private void UserControl_MouseUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            if (e.RightButton == System.Windows.Input.MouseButtonState.Released)
            {
                if (_zoomBoxActive)
                {


                    DrawZoomBox();
                    // A zoom box 6 px wide or narrower, or with no height, is treated as a click and
                    // zooms back out to the data bounds. A wider one zooms to the box.
                    if (_zoomBoxRect.Width > 6 & _zoomBoxRect.Height > 0)
                    {
                        // The box is converted to data bounds with the current scales. With left
                        // border 56, MinX 0 and 10 pixels per unit, a box at x 156 and 200 wide
                        // gives X 10..30. Y is measured upward from the plot bottom to the box
                        // bottom.
                        _autoScale = false;
                        _zoomToMinX = _graphMinX + ((_zoomBoxRect.X - _graphLeftBorder) / _graphScaleX);
                        _zoomToMaxX = (_zoomBoxRect.Width / _graphScaleX) + _zoomToMinX;
                        _zoomFromMaxX = _graphMaxX;
                        _zoomFromMinX = _graphMinX;

                        _zoomToMinY = _graphMinY + ((this.ActualHeight - _zoomBoxRect.Bottom - _graphBottomBorder) / _graphScaleY);
                        _zoomToMaxY = (_zoomBoxRect.Height / _graphScaleY) + _zoomToMinY;
                        _zoomFromMaxY = _graphMaxY;
                        _zoomFromMinY = _graphMinY;
                        // Each box zoom raises the level, which makes later left presses pan.
                        _zoomLevel++;
                        StartZoomAnim();
                    }
                    else
                    {
                        // Zoom out animates from the current view to the whole-number data bounds
                        // and resets the level.
                        _zoomFromMaxY = _graphMaxY;
                        _zoomFromMinY = _graphMinY;
                        _zoomFromMaxX = _graphMaxX;
                        _zoomFromMinX = _graphMinX;

                        _zoomToMinX = (int)_dataMinX;
                        _zoomToMaxX = (int)_dataMaxX;
                        _zoomToMinY = (int)_dataMinY;
                        _zoomToMaxY = (int)_dataMaxY;
                        _zoomBoxActive = false;
                        _zoomLevel = 0;
                        StartZoomAnim();
                    }

                }
            }
            // Ends a pan and returns a dragged strip to its normal brush. A left click that did
            // not move the view while zoomed animates back to the data bounds.
            if (e.LeftButton == System.Windows.Input.MouseButtonState.Released)
            {
                if (_zoomPanActive)
                {
                    _zoomPanActive = false;
                    if (_vScrollDrag || _hScrollDrag)
                    {
                        _hScrollDrag = false;
                        _vScrollDrag = false;
                        DrawGraphBackground();
                    }
                    // The anchor follows the cursor during a pan, so this distance detects a click
                    // only together with _zoomPanned being false.
                    if (Math.Abs(_zoomBoxClickX - e.GetPosition(this).X) < 4)
                    {
                        if (Math.Abs(_zoomBoxClickY - e.GetPosition(this).Y) < 4)
                        {
                            if (_zoomLevel > 0 & _zoomPanned == false)
                            {
                                _zoomFromMaxY = _graphMaxY;
                                _zoomFromMinY = _graphMinY;
                                _zoomFromMaxX = _graphMaxX;
                                _zoomFromMinX = _graphMinX;

                                _zoomToMinX = (int)_dataMinX;
                                _zoomToMaxX = (int)_dataMaxX;
                                _zoomToMinY = (int)_dataMinY;
                                _zoomToMaxY = (int)_dataMaxY;
                                _zoomBoxActive = false;
                                _zoomLevel = 0;
                                StartZoomAnim();
                            }

                        }
                    }
                }

            }


        }

        /// <summary>
        /// Last mouse position in control coordinates, from MouseMove.
        /// </summary>
        private Point mousePos;
    }



}
