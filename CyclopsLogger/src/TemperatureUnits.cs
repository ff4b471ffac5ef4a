/*
 * Converts a temperature between Celsius, Fahrenheit, Kelvin and Rankine. It first turns the input
 * into Celsius, then turns that into the target unit. Celsius has no case in either switch and
 * passes through unchanged.
 */
using System;


namespace CyclopsLogger
{   
    public static class TemperatureUnits
    {

        #region Run-Time Code
        /// <summary>
        /// Each value is the letter's character code, so casting a value to char gives its letter.
        /// </summary>
        public enum UnitTypes
        {
            C = 'C',
            F = 'F',
            K = 'K',
            R = 'R',
        }

        public static double Convert(double Temperature, UnitTypes FromUnit, UnitTypes ToUnit)
        {
            // Returns the input as it is, with no round trip through Celsius.
            if (FromUnit == ToUnit)
            {
                return Temperature;
            }


            double tCelcius = Temperature;
            switch (FromUnit)
            {
                case UnitTypes.K:
                    tCelcius = Temperature - 273.15;
                    break;
                case UnitTypes.F:
                    tCelcius = (1.0/ 1.8)*(Temperature- 32);
                    break;
                case UnitTypes.R:
                    // For example, 491.67 R gives 0 C, and the output case then turns 0 C back
                    // into 491.67 R.
                    tCelcius = (Temperature - 491.67) * (5.0 / 9.0);
                    break;
            }

            double tReturnValue = tCelcius;
            // For example, 212 F becomes 100 C in the first step and 373.15 K in this one.
            switch (ToUnit)
            {
                case UnitTypes.F:
                    tReturnValue = tCelcius*1.8+ 32.0;
                    break;
                case UnitTypes.K:
                    tReturnValue = tCelcius +273.15;
                    break;
                case UnitTypes.R:
                    tReturnValue = (tCelcius + 273.15) * 1.8;
                    break;
            }
                  
            return tReturnValue;
        }

#endregion


    }

}
