/*
 * Holds the logger's user options as settable properties, each starting with the value a first
 * start uses, so a fresh instance is already complete before any saved values are applied.
 */
using System;
using System.IO;

namespace CyclopsLogger
{
    /// <summary>
    /// The logger's saved options, written with XmlSerializer as Settings.xml in SettingsFilePath.
    /// The defaults are used on a first start, before any Settings.xml exists.
    /// </summary>
    public class Settings
    {
        /// <summary>
        /// Computed once per process from the user's application data folder, and both
        /// SettingsFilePath and RouteFilePath take their defaults from it, so routes default to
        /// CyclopsRoutes.xml inside that same CyclopsLogger folder.
        /// </summary>
        private static readonly string AppFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CyclopsLogger");

        public string SettingsFilePath { get; set; } = AppFolder;
        /// <summary>
        /// Data files default to a separate CyclopsLogger folder under the user's documents, not
        /// the application data folder.
        /// </summary>
        public string DataFileLocation { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "CyclopsLogger");
        public string RouteFilePath { get; set; } = Path.Combine(AppFolder, "CyclopsRoutes.xml");
        public string SelectedLanguage { get; set; } = "en";
        public TempUnitsMode selectedTempUnitsMode { get; set; } = TempUnitsMode.Celcius;

        public bool IsSaveFormatXml { get; set; } = true;
        public bool IsAutoSaveEnabled { get; set; } = true;
        public bool IsTriggerPressedDataSaved { get; set; } = true;
        /// <summary>
        /// Erasing the device after a download is off unless the user turns it on.
        /// </summary>
        public bool EraseCyclopsDataAfterDownload { get; set; }

        public bool IsTimedModeEnabled { get; set; }
        /// <summary>
        /// The interval defaults to 10 but only matters once IsTimedModeEnabled is set, which
        /// defaults to false.
        /// </summary>
        public int TimedModeInterval { get; set; } = 10;

        public bool IsBackgroundEnabled { get; set; }
        /// <summary>
        /// With background correction off by default, the temperature starts at 0 while emissivity
        /// and window factors start at 1.0.
        /// </summary>
        public float BackgroundTemperature { get; set; }
        public float BackgroundEmissivity { get; set; } = 1.0f;
        public float BackgroundWindow { get; set; } = 1.0f;

        /// <summary>
        /// All four trend lines start enabled, while ChartTimedModeEnabled starts off.
        /// </summary>
        public bool MaxTrendEnabled { get; set; } = true;
        public bool CurrentTrendEnabled { get; set; } = true;
        public bool MeanTrendEnabled { get; set; } = true;
        public bool MinTrendEnabled { get; set; } = true;
        public bool ChartTimedModeEnabled { get; set; }
    }
}
