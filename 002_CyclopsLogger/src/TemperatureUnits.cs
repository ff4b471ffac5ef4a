namespace CyclopsLogger
{
    /// <summary>
    /// Each value is the unit letter used for a reading.
    /// </summary>
    public enum TemperatureUnits
    {
        Celcius = 'C',
        Fahrenheit = 'F',
        Rankine = 'R',
        Kelvin = 'K'
    }
}
