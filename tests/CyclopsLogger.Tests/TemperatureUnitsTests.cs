/*
 * Checks TemperatureUnits.Convert across Celsius, Fahrenheit, Kelvin and Rankine using fixed
 * points. The cases cover all twelve ordered pairs of distinct scales plus one same-scale
 * conversion.
 */
using Xunit;

namespace CyclopsLogger.Tests
{
    public class TemperatureUnitsTests
    {
        /// <summary>
        /// Rankine is Kelvin times 1.8, so 300 K gives 540 R and 100 °C gives 373.15 K, which is
        /// 671.67 R.
        /// </summary>
        [Theory]
        [InlineData(100.0, TemperatureUnits.UnitTypes.C, TemperatureUnits.UnitTypes.F, 212.0)]
        [InlineData(100.0, TemperatureUnits.UnitTypes.C, TemperatureUnits.UnitTypes.K, 373.15)]
        [InlineData(100.0, TemperatureUnits.UnitTypes.C, TemperatureUnits.UnitTypes.R, 671.67)]
        [InlineData(212.0, TemperatureUnits.UnitTypes.F, TemperatureUnits.UnitTypes.C, 100.0)]
        [InlineData(32.0, TemperatureUnits.UnitTypes.F, TemperatureUnits.UnitTypes.K, 273.15)]
        [InlineData(32.0, TemperatureUnits.UnitTypes.F, TemperatureUnits.UnitTypes.R, 491.67)]
        [InlineData(0.0, TemperatureUnits.UnitTypes.K, TemperatureUnits.UnitTypes.C, -273.15)]
        [InlineData(0.0, TemperatureUnits.UnitTypes.K, TemperatureUnits.UnitTypes.F, -459.67)]
        [InlineData(300.0, TemperatureUnits.UnitTypes.K, TemperatureUnits.UnitTypes.R, 540.0)]
        [InlineData(491.67, TemperatureUnits.UnitTypes.R, TemperatureUnits.UnitTypes.C, 0.0)]
        [InlineData(671.67, TemperatureUnits.UnitTypes.R, TemperatureUnits.UnitTypes.F, 212.0)]
        [InlineData(540.0, TemperatureUnits.UnitTypes.R, TemperatureUnits.UnitTypes.K, 300.0)]
        [InlineData(-40.0, TemperatureUnits.UnitTypes.F, TemperatureUnits.UnitTypes.F, -40.0)]
        public void Convert_GivesTheSameTemperatureOnTheOtherScale(double value, TemperatureUnits.UnitTypes from, TemperatureUnits.UnitTypes to, double expected)
        {
            // Precision 9 rounds both values to nine decimal places, so a floating-point result
            // such as 373.15000000000003 still equals 373.15.
            Assert.Equal(expected, TemperatureUnits.Convert(value, from, to), 9);
        }
    }
}
