/*
 * Draws a graph as three stacked DrawingVisual layers (background, graph and overlay) that the
 * canvas exposes as its visual children in place of a panel's usual children list. Each layer
 * property swaps its visual in both the visual and logical trees. GetVisualChild orders the layers
 * so the background renders first and the overlay last, on top.
 */
using System.Windows.Controls;
using System.Windows.Media;

namespace GraphControls
{
    /// <summary>
    /// Canvas optimized for graph rendering.
    /// </summary>
    class GraphCanvas : Canvas
    {
        #region Private members
        private DrawingVisual _graphVisual;
        private DrawingVisual _backVisual;
        private DrawingVisual _overlayVisual;
        #endregion Private members

        #region Properties
        public DrawingVisual graphVisual
        {
            get { return _graphVisual; }
            set
            {
                // Setting again removes the visual it replaces before adding the new one.
                RemoveVisualChild(_graphVisual);
                RemoveLogicalChild(_graphVisual);
                _graphVisual = value;
                AddVisualChild(_graphVisual);
                AddLogicalChild(_graphVisual);
            }
        }

        public DrawingVisual backVisual
        {
            get { return _backVisual; }
            set
            {
                RemoveVisualChild(_backVisual);
                RemoveLogicalChild(_backVisual);
                _backVisual = value;
                AddVisualChild(_backVisual);
                AddLogicalChild(_backVisual);
            }
        }

        public DrawingVisual OverlayVisual
        {
            get { return _overlayVisual; }
            set
            {
                RemoveVisualChild(_overlayVisual);
                RemoveLogicalChild(_overlayVisual);
                _overlayVisual = value;
                AddVisualChild(_overlayVisual);
                AddLogicalChild(_overlayVisual);
            }
        }
        #endregion Properties

        public GraphCanvas()
        {
            // Turning off hit testing lets mouse input pass through the canvas and its layers to
            // whatever lies beneath.
            IsHitTestVisible = false;
        }

        protected override int VisualChildrenCount
        {
            get
            {
                // Fixed at three to match the three indices GetVisualChild answers, so WPF asks
                // only for children 0 to 2.
                return 3;
            }
        }

        /// <summary>
        /// Index order is render order: index 0 draws first, so the back visual sits underneath,
        /// the graph in the middle and the overlay on top.
        /// </summary>
        protected override Visual GetVisualChild(int index)
        {
            if (index == 0)
                return _backVisual;
            else if (index == 1)
                return _graphVisual;
            else if (index == 2)
                return _overlayVisual;
            else
                return null;
        }
    }
}
