namespace CyclopsLogger
{
    /// <summary>
    /// Dispatcher delegates and events used by the pages.
    /// </summary>
    public delegate void DelegateAddValue(CyclopsMeasurement val);
    public delegate void DelegateAddDevice(string deviceID);
    public delegate void DelegateSetSearchInProg(bool isInProgress);
    public delegate void SendRouteEventHandler(Route route);
    public delegate void SelectedRouteLocationEventHandler(int slotID);
}
