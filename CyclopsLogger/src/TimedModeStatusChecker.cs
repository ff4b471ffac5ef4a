using System;
using System.Linq;
using System.Threading;

namespace CyclopsLogger
{
    /// <summary>
    /// This class causes the current thread to be blocked from proceeding
    /// until maxCount calls to CheckStatus have occurred.  When the counter
    /// reaches maxCount, the AutoResetEvent is set to allow the blocked
    /// thread to proceed.
    /// </summary>
    class TimedModeStatusChecker
    {
        private int invokeCount, maxCount;

        public TimedModeStatusChecker(int count)
        {
            invokeCount  = 0;
            maxCount = count;
        }

        // This method is called by the timer delegate.
        public void CheckStatus(Object stateInfo) 
        {
             // stateInfo must be the AutoResetEvent given to the timer, or the cast throws.
             AutoResetEvent autoEvent = (AutoResetEvent)stateInfo;
             invokeCount++;
             // With count 3 the event is set on calls 3, 6 and 9. A count of zero or less sets it
             // on every call.
             if(invokeCount >= maxCount) 
             {
                 // Reset the counter and signal the waiting thread.
                 invokeCount = 0;
                 autoEvent.Set();
             }
        }
    }
}
