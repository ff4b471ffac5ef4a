// Stand-in for ThreadingComponent.CircularProgressBar (assembly CircularProgressBar), an outside
// control no registry serves: an indeterminate progress bar, shown and hidden by the pages.
using System.Windows.Controls;

namespace ThreadingComponent
{
    public class CircularProgressBar : ProgressBar
    {
        public CircularProgressBar()
        {
            IsIndeterminate = true;
        }
    }
}
