using System;

namespace CyclopsLogger
{
    /// <summary>
    /// Class providing Temperature correction data for the Cyclops
    /// </summary>
    public class CyclopsTemperatureCorrection
    {
        /// <summary>
        /// Enum representing the types of Cyclops
        /// </summary>
        /// <remarks>Zero based</remarks>
        public enum CyclopsTypes
        {
            /// <summary>
            /// C100 is zero, so it is the default value of an unset CyclopsTypes field.
            /// </summary>
            C100,
            C160,
            C055,
            C390,
        }

        /// <summary>
        /// Set only by the DeviceType setter. Every lookup below assumes it is not null.
        /// </summary>
        private CyclopsTemperatureCorrectionData _correctionData;

        private CyclopsTypes _cyclopsType;

        /// <summary>
        /// Device type.
        /// </summary>
        public CyclopsTypes DeviceType
        {
            get
            {
                return _cyclopsType;
            }
            set
            {
                // Assigning the current type again keeps the loaded table instead of building a
                // new one.
                if (_cyclopsType != value)
                {
                    _cyclopsType = value;

                    switch (_cyclopsType)
                    {
                        case CyclopsTypes.C055:
                            _correctionData = new C055CorrectionData();
                            break;

                        case CyclopsTypes.C100:
                            _correctionData = new C100CorrectionData();
                            break;

                        case CyclopsTypes.C160:
                            _correctionData = new C160CorrectionData();
                            break;

                        case CyclopsTypes.C390:
                            _correctionData = new C390CorrectionData();
                            break;
                    }
                    // Every new table replaces the cached length, because the lookups use it to
                    // find the last entry.
                    _tableLength = _correctionData.ScaleShapeTable.Length;
                }
            }
        }

        private int _tableLength;

        /// <summary>
        /// Constructor
        /// </summary>
        public CyclopsTemperatureCorrection()
        {
            // The field starts as C100 (zero). Seeding it with a different type makes the next
            // line count as a change, so the setter loads the C100 table. Without this,
            // _correctionData would stay null.
            _cyclopsType = CyclopsTypes.C390;
            DeviceType = CyclopsTypes.C100;
        }

        /// <summary>
        /// Corrects for radiation reflected off an object back into the instrument from the background.
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <param name="background">The temperature of the background</param>
        /// <param name="emissivity">The emissivity setting of the object</param>
        /// <returns>The temperature of the object having been corrected for background irradiance</returns>
        public double CorrectTempForBackground(double temperature, double background, double emissivity)
        {
            double objectTemperature = temperature;
            // At emissivity 1 the input is returned unchanged, without table clamping or rounding.
            // Any other emissivity must be nonzero because it is a divisor below.
            if (emissivity != 1)
            {
                // Get equivalent energies for temperature and background.
                double objectEnergy = GetEnergyFromTemperature(temperature);
                // Example: object energy 1000, background energy 400, emissivity 0.8 gives (1000 -
                // 0.2 * 400) / 0.8 = 1150.
                double backgroundEnergy = GetEnergyFromTemperature(background);

                // Calculate background corrected energy value
                double newEnergy = (objectEnergy - (1 - emissivity) * backgroundEnergy) / emissivity;

                // Get equivalent temperature from new energy value
                objectTemperature = GetTemperatureFromEnergy(newEnergy);
            }
            return objectTemperature;
        }

        /// <summary>
        /// Corrects for radiation reflected off an object back into the instrument from the background.
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <param name="background">The temperature of the background</param>
        /// <param name="emissivity">The emissivity setting of the object</param>
        /// <param name="temperatureUnits">Temperature units the parameters and return value are in.</param>
        /// <returns>The temperature of the object having been corrected for background irradiance</returns>
        public double CorrectTempForBackground(double temperature, double background, double emissivity, TemperatureUnits.UnitTypes temperatureUnits)
        {
            // The tables are read in degrees C, so inputs are converted to C and the result is
            // converted back.
            double tempC = TemperatureUnits.Convert(temperature, temperatureUnits, TemperatureUnits.UnitTypes.C);
            double backgroundC = TemperatureUnits.Convert(background, temperatureUnits, TemperatureUnits.UnitTypes.C);

            return TemperatureUnits.Convert(this.CorrectTempForBackground(tempC, backgroundC, emissivity), TemperatureUnits.UnitTypes.C, temperatureUnits);
        }

        /// <summary>
        /// Corrects for radiation reflected off an object back into the instrument from the background.
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <param name="background">The temperature of the background</param>
        /// <param name="emissivity">The emissivity setting of the object</param>
        /// <param name="window">Emissivity setting of the window</param>
        /// <param name="temperatureUnits">Temperature units the parameters and return value are in.</param>
        /// <returns>The temperature of the object having been corrected for background irradiance</returns>
        public double CorrectTempForBackground(double temperature, double background, double emissivity, double window, TemperatureUnits.UnitTypes temperatureUnits)
        {
            // Converted to C for the same reason as the overload without a window.
            double tempC = TemperatureUnits.Convert(temperature, temperatureUnits, TemperatureUnits.UnitTypes.C);
            double backgroundC = TemperatureUnits.Convert(background, temperatureUnits, TemperatureUnits.UnitTypes.C);

            return TemperatureUnits.Convert(this.CorrectTempForBackground(tempC, backgroundC, emissivity, window), TemperatureUnits.UnitTypes.C, temperatureUnits);
        }

        /// <summary>
        /// Corrects for radiation reflected off an object back into the instrument from the background.
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <param name="background">The temperature of the background</param>
        /// <param name="emissivity">The emissivity setting of the object</param>
        /// <param name="window">emissivity of the window in the path</param>
        /// <returns>The temperature of the object having been corrected for background irradiance</returns>
        public double CorrectTempForBackground(double temperature, double background, double emissivity, double window)
        {
            // Get equivalent energies for temperature and background.
            double objectEnergy = GetEnergyFromTemperature(temperature);
            // There is no shortcut at emissivity 1 here, so the result is always clamped to the
            // table range. With window 1 this matches the single-emissivity formula. Example:
            // energies 1000 and 400, emissivity 0.8, window 0.9 give (1000 - 72) / 0.72 ≈ 1288.9.
            double backgroundEnergy = GetEnergyFromTemperature(background);

            // Calculate background corrected energy value
            double newEnergy = (objectEnergy - window * (1 - emissivity) * backgroundEnergy) / (emissivity * window);

            // Get equivalent temperature from new energy value
            return GetTemperatureFromEnergy(newEnergy);
        }

        /// <summary>
        /// Corrects for emissivity of the object.
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <param name="emissivity">The emissivity setting of the object</param>
        /// <returns>The temperature of the object corrected to the surface temperature using the 
        /// emissivity setting of the instrument.</returns>
        public double CorrectTempForEmissivity(double temperature, double emissivity)
        {
            double objectTemperature = temperature;
            // At emissivity 1 the input is returned unchanged. Example: energy 900 at emissivity
            // 0.9 becomes 1000.
            if (emissivity != 1)
            {
                // Get the equivalent energy for the surface temperature.
                double objectEnergy = GetEnergyFromTemperature(temperature);

                // Correct the object value for the emissivity.
                objectEnergy = objectEnergy / emissivity;

                // Convert corrected energy value back to temperature
                objectTemperature = GetTemperatureFromEnergy(objectEnergy);
            }
            return objectTemperature;
        }

        /// <summary>
        /// Corrects for emissivity of the object.
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <param name="emissivity">The emissivity setting of the object</param>
        /// <param name="unitType">Temperature units for value and return.</param>
        /// <returns>The temperature of the object corrected to the surface temperature using the 
        /// emissivity setting of the instrument.</returns>
        public double CorrectTempForEmissivity(double temperature, double emissivity, TemperatureUnits.UnitTypes unitType)
        {
            // The table works in C, so the value is converted to C and the result is converted
            // back.
            double convertedToC = TemperatureUnits.Convert(temperature, unitType, TemperatureUnits.UnitTypes.C);
            return TemperatureUnits.Convert(CorrectTempForEmissivity(convertedToC, emissivity), TemperatureUnits.UnitTypes.C, unitType);
        }


        /// <summary>
        /// Get the equivalent energy value from a given temperature by linear interpolation of the table
        /// </summary>
        /// <param name="temperature">The temperature of the object</param>
        /// <returns>Effective energy value</returns>
        private double GetEnergyFromTemperature(double temperature)
        {
            double objectEnergy = 0;

            // Temperatures outside the table range take the end energies, so corrections saturate
            // there.
            if (temperature >= _correctionData.MaxTemperature)
            {
                objectEnergy = _correctionData.ScaleShapeTable[_tableLength - 1];
            }
            else if (temperature <= _correctionData.MinTemperature)
            {
                objectEnergy = _correctionData.ScaleShapeTable[0];
            }
            else
            {
                // Index and remainder split the offset from MinTemperature into whole steps and a
                // fraction. Example: Min 0, step 5, temperature 12 gives index 2, remainder 2, and
                // energy t[2] + (t[3] - t[2]) * 0.4. The table must hold one entry per step from
                // Min to Max so that index + 1 is in range.
                int tableIndex = (int)((temperature - _correctionData.MinTemperature) / _correctionData.TemperatureStep);
                uint minEnergy = _correctionData.ScaleShapeTable[tableIndex];
                // Both values are made double before subtracting, so a falling pair gives a
                // negative range instead of a wrapped uint.
                double energyRange = (double)_correctionData.ScaleShapeTable[tableIndex + 1] - (double)minEnergy;
                double tempRemainder = (temperature - _correctionData.MinTemperature) % _correctionData.TemperatureStep;
                objectEnergy = minEnergy + energyRange * (tempRemainder / _correctionData.TemperatureStep);
            }
            return objectEnergy;
        }

        /// <summary>
        /// Get the equivalent temperature value from an energy value by look-up and interpolation using the 
        /// energy/temperature table.
        /// </summary>
        /// <param name="energy">An energy value</param>
        /// <returns>equivalent temperature</returns>
        private double GetTemperatureFromEnergy(double energy)
        {
            double objectTemperature = 0;

            // Values out of range are clamped to the table limits
            if (energy <= _correctionData.ScaleShapeTable[0])
            {
                return _correctionData.MinTemperature;
            }
            if (energy >= _correctionData.ScaleShapeTable[_tableLength - 1])
            {
                return _correctionData.MaxTemperature;
            }

            // Find the table index.
            uint uEnergy = (uint)energy;
            // The energy is cut to a whole number here, so any fraction in it is dropped from the
            // result.
            int tableIndex = FindTableIndex(uEnergy);

            // Calculate the temperature.
            double energyRange = (double)_correctionData.ScaleShapeTable[tableIndex + 1] - (double)_correctionData.ScaleShapeTable[tableIndex];
            // FindTableIndex returns the floor entry, so uEnergy is never below it and the uint
            // subtraction cannot wrap.
            double energyAboveMin = (double)(uEnergy - _correctionData.ScaleShapeTable[tableIndex]);
            // Example: Min 0, step 5, index 2, t[2] = 200, t[3] = 300, energy 250 gives 0 + 10 +
            // 0.5 * 5 = 12.5.
            objectTemperature = _correctionData.MinTemperature + tableIndex * _correctionData.TemperatureStep + (energyAboveMin / energyRange) * _correctionData.TemperatureStep;

            return objectTemperature;
        }

        /// <summary>
        /// Find the index into the table FLOOR of the value.  This is the lower index of the pair of table values that value lies between.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private int FindTableIndex(uint value)
        {
            // Array.BinarySearch needs the table in ascending order. An exact match returns its
            // own index.
            int index = Array.BinarySearch(_correctionData.ScaleShapeTable, value);
            // Example: for a value between t[2] and t[3], BinarySearch returns ~3 = -4, and 4 - 2
            // gives 2.
            if (index < 0)
            {
                // If value is not in the table, the bitwise complement of the index of the first
                // larger value is returned. This number is always negative.
                // -(index) - 1 gives the index of the first value greater than the value we are looking for,
                // so subtracting another 1 gives the index of the last value less than it.
                index = -index - 2;
            }
            return index;
        }
    }

    /// <summary>
    /// Class containing Temperature correction data
    /// </summary>
    public class CyclopsTemperatureCorrectionData
    {
        #region Fields
        /// <summary>
        /// Each model's class fills these fields. The table must rise in value and hold (max - min)
        /// / step + 1 entries. For example, min 0, max 100 and step 5 give 21 entries.
        /// </summary>
        protected int _maxTemp;
        protected int _minTemp;
        protected double _tempStep;
        protected uint[] _scaleShapeTable;
        #endregion

        #region Properties

        /// <summary>
        /// Maximum temperature.
        /// </summary>
        internal int MaxTemperature
        {
            get { return _maxTemp; }
        }

        /// <summary>
        /// Minimum temperature.
        /// </summary>
        internal int MinTemperature
        {
            get { return _minTemp; }
        }

        /// <summary>
        /// Temperature step size in table.
        /// </summary>
        internal double TemperatureStep
        {
            get { return _tempStep; }
        }

        /// <summary>
        /// Cyclops energy Temperature table.
        /// </summary>
        internal uint[] ScaleShapeTable
        {
            // Returns the stored array itself, not a copy.
            get { return _scaleShapeTable; }
        }
        #endregion

        /// <summary>
        /// Constructor
        /// </summary>
        public CyclopsTemperatureCorrectionData()
        {
        }
    }
}
