/*
 * Tests for the data classes. Measurements are written to a temporary CSV file and read back, and
 * CSV output is checked to leave out [CsvIgnore] and get-only properties. Settings defaults are
 * checked and Settings is sent through XmlSerializer. The four correction tables are read by
 * reflection and checked for size and order, and background correction is checked per model and
 * across units. Each test builds its own objects, and the only outside state is the temporary
 * file, which is deleted in a finally block.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Serialization;
using Xunit;

namespace CyclopsLogger.Tests
{
    public class DataTests
    {
        [Fact]
        public void CsvSerializer_RoundTripsMeasurementsThroughAFile()
        {
            // The first measurement sets every field, with values CSV has to escape: a comma and
            // quotes in Route, CR LF in Location, and milliseconds and Local kind in the
            // timestamp. The second leaves every field but CurrentValue at its default, so default
            // and null values must round-trip too.
            var saved = new ObservableCollection<Measurement>
            {
                new Measurement
                {
                    TimeStamp = new DateTime(2019, 3, 21, 14, 5, 30, 123, DateTimeKind.Local),
                    CurrentValue = 1023.7f, MaxValue = 1100.25f, MeanValue = 1050.1f, MinValue = 998.3f,
                    Emissivity = 0.95f, WindowCorrection = 0.875f, BackgroundCorrection = 21.5f,
                    InstrumentType = "C100L", Route = "Kiln, \"north\" side", Location = "L1\r\nfloor 2",
                    Units = CyclopsDevice.TemperatureUnits.Fahrenheit, DataMode = DataCode.Peak,
                },
                new Measurement { CurrentValue = -12.5f },
            };
            // The "N" form of a new Guid gives a name unique to this run, and the finally block
            // removes the file even when an assertion fails.
            string path = Path.Combine(Path.GetTempPath(), "vm_csv_" + Guid.NewGuid().ToString("N") + ".csv");
            try
            {
                // The first using closes the write stream before the file is reopened for reading.
                using (var stream = new FileStream(path, FileMode.Create, FileAccess.Write))
                    new CsvSerializer<Measurement>().Serialize(stream, saved);
                IList<Measurement> read;
                using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read))
                    read = new CsvSerializer<Measurement>().Deserialize(stream);

                Assert.Equal(2, read.Count);
                // Every public property is compared by reflection, so a property added to
                // Measurement is covered without changing this test. Equal on boxed floats needs
                // the exact value back, not a rounded one.
                foreach (PropertyInfo p in typeof(Measurement).GetProperties())
                    for (int i = 0; i < saved.Count; i++)
                        Assert.Equal(p.GetValue(saved[i]), p.GetValue(read[i]));
                // DateTime equality ignores Kind, so the Local kind needs its own check.
                Assert.Equal(DateTimeKind.Local, read[0].TimeStamp.Kind);
            }
            finally
            {
                File.Delete(path);
            }
        }

        /// <summary>
        /// Secret carries CsvIgnore and ReadOnly has no setter, so neither should appear in the
        /// output.
        /// </summary>
        public class Row
        {
            public string Name { get; set; }
            [CsvIgnore]
            public string Secret { get; set; }
            public int Count { get; set; }
            public int ReadOnly { get { return 7; } }
        }

        [Fact]
        public void CsvSerializer_LeavesOutCsvIgnoreAndReadOnlyProperties()
        {
            var stream = new MemoryStream();
            new CsvSerializer<Row>().Serialize(stream, new[] { new Row { Name = "a", Secret = "s", Count = 3 } });
            // GetString keeps a byte order mark as a character, so a mark written ahead of the
            // header would make the first line differ from "Name,Count". RemoveEmptyEntries drops
            // the empty piece after the final CR LF.
            string[] lines = Encoding.UTF8.GetString(stream.ToArray()).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);

            Assert.Equal(new[] { "Name,Count", "a,3" }, lines);
            // The same MemoryStream is rewound so Deserialize reads exactly what was just written.
            stream.Position = 0;
            Row row = new CsvSerializer<Row>().Deserialize(stream).Single();
            // Secret was never written, so it stays null on the row read back.
            Assert.Null(row.Secret);
            Assert.Equal(3, row.Count);
        }

        [Fact]
        public void Settings_DefaultsSuitAFreshMachineAndSurviveSettingsXml()
        {
            // A new Settings stands for a machine with no saved settings: paths must be rooted,
            // and the route file must have a directory part.
            var fresh = new Settings();
            Assert.True(fresh.TimedModeInterval > 0);
            Assert.True(Path.IsPathRooted(fresh.SettingsFilePath));
            Assert.True(Path.IsPathRooted(fresh.DataFileLocation));
            Assert.False(string.IsNullOrEmpty(Path.GetDirectoryName(fresh.RouteFilePath)));
            Assert.Equal("en", fresh.SelectedLanguage);

            // SelectedLanguage is set away from its default of "en", so a language that
            // XmlSerializer drops would come back different.
            var changed = new Settings
            {
                selectedTempUnitsMode = TempUnitsMode.Rankine, IsSaveFormatXml = false, TimedModeInterval = 30,
                DataFileLocation = "/data/cyclops", EraseCyclopsDataAfterDownload = true, BackgroundEmissivity = 0.8f,
                SelectedLanguage = "de",
            };
            var serializer = new XmlSerializer(typeof(Settings));
            var xml = new StringWriter();
            serializer.Serialize(xml, changed);
            var read = (Settings)serializer.Deserialize(new StringReader(xml.ToString()));

            foreach (PropertyInfo p in typeof(Settings).GetProperties())
                Assert.Equal(p.GetValue(changed), p.GetValue(read));
        }

        [Theory]
        [InlineData(typeof(C055CorrectionData))]
        [InlineData(typeof(C100CorrectionData))]
        [InlineData(typeof(C160CorrectionData))]
        [InlineData(typeof(C390CorrectionData))]
        public void CorrectionTables_HoldOneStrictlyRisingEntryPerStep(Type tableType)
        {
            // Each table type needs a public parameterless constructor for Activator to build it.
            var data = (CyclopsTemperatureCorrectionData)Activator.CreateInstance(tableType);
            // Reads a non-public instance property declared on the base class by name, cast to the
            // type asked for.
            T Get<T>(string name) => (T)typeof(CyclopsTemperatureCorrectionData)
                .GetProperty(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(data);
            uint[] table = Get<uint[]>("ScaleShapeTable");

            // One entry per temperature step, ends included, with the quotient truncated. For
            // example, 500 to 1500 in steps of 10 needs 100 + 1 = 101 entries.
            Assert.Equal((int)((Get<int>("MaxTemperature") - Get<int>("MinTemperature")) / Get<double>("TemperatureStep")) + 1, table.Length);
            // Strictly rising, so two equal neighbours fail as well as a drop.
            for (int i = 1; i < table.Length; i++)
                Assert.True(table[i] > table[i - 1], tableType.Name + " falls or stalls at entry " + i);
        }

        [Theory]
        [InlineData(CyclopsTemperatureCorrection.CyclopsTypes.C055, 1500.0, 900.0, 1200.0)]
        [InlineData(CyclopsTemperatureCorrection.CyclopsTypes.C100, 1000.0, 500.0, 800.0)]
        [InlineData(CyclopsTemperatureCorrection.CyclopsTypes.C160, 800.0, 300.0, 600.0)]
        [InlineData(CyclopsTemperatureCorrection.CyclopsTypes.C390, 500.0, 100.0, 400.0)]
        public void BackgroundCorrection_UsesEachModelsTable(CyclopsTemperatureCorrection.CyclopsTypes type, double target, double coolBackground, double hotBackground)
        {
            var correction = new CyclopsTemperatureCorrection { DeviceType = type };

            // With both factors at 1.0, the result must equal the target to two decimal places,
            // whatever the background.
            Assert.Equal(target, correction.CorrectTempForBackground(target, hotBackground, 1.0, 1.0), 2);
            double withCool = correction.CorrectTempForBackground(target, coolBackground, 0.8, 1.0);
            double withHot = correction.CorrectTempForBackground(target, hotBackground, 0.8, 1.0);
            // With the first factor at 0.8, a hotter background must give a lower result than a
            // cooler one.
            Assert.True(withHot < withCool);
        }

        [Fact]
        public void BackgroundCorrection_InFahrenheitAgreesWithCelsius()
        {
            var correction = new CyclopsTemperatureCorrection();
            double celsius = correction.CorrectTempForBackground(1000.0, 700.0, 0.7, 0.9);
            // The same inputs in Fahrenheit: 1000 °C is 1832 °F and 700 °C is 1292 °F (700 × 9/5 +
            // 32).
            double fahrenheit = correction.CorrectTempForBackground(1832.0, 1292.0, 0.7, 0.9, TemperatureUnits.UnitTypes.F);

            // The Celsius result, converted to Fahrenheit, must match the Fahrenheit call to three
            // decimal places.
            Assert.Equal(TemperatureUnits.Convert(celsius, TemperatureUnits.UnitTypes.C, TemperatureUnits.UnitTypes.F), fahrenheit, 3);
        }
    }
}
