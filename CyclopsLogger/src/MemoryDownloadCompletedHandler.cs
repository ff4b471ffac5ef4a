/*
 * Delegate type with no parameters, so handlers receive no data.
 */
namespace CyclopsLogger
{
    public delegate void MemoryDownloadCompletedHandler();
}
