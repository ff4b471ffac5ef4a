using System;

namespace CyclopsLogger
{
    /// <summary>
    /// The energy/temperature tables for each Cyclops model, one entry per 1 °C from
    /// MinTemperature to MaxTemperature. Each entry is the Planck spectral radiance at the
    /// model's wavelength, scaled so the top entry is 4,000,000,000. Each range is the model's
    /// measuring span, given on its class below; over it consecutive entries differ by at least
    /// five, so the table is strictly rising.
    /// </summary>
    internal static class PlanckTable
    {
        /// <summary>
        /// Second radiation constant c2 = h c / k, in µm·K.
        /// </summary>
        private const double C2 = 14387.77;
        private const double TopEnergy = 4.0e9;

        internal static uint[] Build(double wavelengthMicrons, int minTemp, int maxTemp, double tempStep)
        {
            int length = (int)Math.Round((maxTemp - minTemp) / tempStep) + 1;
            double scale = TopEnergy / Radiance(wavelengthMicrons, maxTemp);
            uint[] table = new uint[length];
            for (int i = 0; i < length; i++)
            {
                table[i] = (uint)Math.Round(Radiance(wavelengthMicrons, minTemp + i * tempStep) * scale);
            }
            return table;
        }

        /// <summary>
        /// Planck's law without its constant factor: 1 / (λ^5 (exp(c2 / λT) - 1)), T in °C.
        /// </summary>
        private static double Radiance(double wavelengthMicrons, double temperatureC)
        {
            double kelvin = temperatureC + 273.15;
            return 1.0 / (Math.Pow(wavelengthMicrons, 5) * (Math.Exp(C2 / (wavelengthMicrons * kelvin)) - 1.0));
        }
    }

    /// <summary>
    /// C055: 0.55 µm, 800 to 3000 °C.
    /// </summary>
    public class C055CorrectionData : CyclopsTemperatureCorrectionData
    {
        public C055CorrectionData()
        {
            _minTemp = 800;
            _maxTemp = 3000;
            _tempStep = 1.0;
            _scaleShapeTable = PlanckTable.Build(0.55, _minTemp, _maxTemp, _tempStep);
        }
    }

    /// <summary>
    /// C100: 1.0 µm, 400 to 3000 °C.
    /// </summary>
    public class C100CorrectionData : CyclopsTemperatureCorrectionData
    {
        public C100CorrectionData()
        {
            _minTemp = 400;
            _maxTemp = 3000;
            _tempStep = 1.0;
            _scaleShapeTable = PlanckTable.Build(1.0, _minTemp, _maxTemp, _tempStep);
        }
    }

    /// <summary>
    /// C160: 1.6 µm, 200 to 2000 °C.
    /// </summary>
    public class C160CorrectionData : CyclopsTemperatureCorrectionData
    {
        public C160CorrectionData()
        {
            _minTemp = 200;
            _maxTemp = 2000;
            _tempStep = 1.0;
            _scaleShapeTable = PlanckTable.Build(1.6, _minTemp, _maxTemp, _tempStep);
        }
    }

    /// <summary>
    /// C390: 3.9 µm, 0 to 1500 °C.
    /// </summary>
    public class C390CorrectionData : CyclopsTemperatureCorrectionData
    {
        public C390CorrectionData()
        {
            _minTemp = 0;
            _maxTemp = 1500;
            _tempStep = 1.0;
            _scaleShapeTable = PlanckTable.Build(3.9, _minTemp, _maxTemp, _tempStep);
        }
    }
}
