namespace CyclopsLogger
{
    /// <summary>
    /// Live: readings come from the connected device. File: a loaded data file is shown.
    /// </summary>
    public enum LoggerMode
    {
        Live,
        File
    }
}
