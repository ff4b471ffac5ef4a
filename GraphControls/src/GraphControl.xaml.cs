using System.Timers;

using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace GraphControls
{
    /// <summary>
    /// Interaction logic for GraphControl
    /// </summary>
    /// 

    public partial class GraphControl : UserControl
    {
    }
}
