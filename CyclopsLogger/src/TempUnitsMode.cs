namespace CyclopsLogger
{
    /// <summary>
    /// The units readings are shown and saved in. Instrument keeps the device's own units.
    /// </summary>
    public enum TempUnitsMode
    {
        Celcius,
        Fahrenheit,
        Kelvin,
        Rankine,
        Instrument
    }
}
