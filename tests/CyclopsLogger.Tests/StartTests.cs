/*
 * Checks that App.xaml's StartupUri names a compiled page: it reads the attribute from the
 * App.xaml in the test output folder, loads CyclopsLogger.exe from the same folder, and looks for
 * the matching key in its CyclopsLogger.g.resources stream.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Resources;
using System.Xml.Linq;
using Xunit;

namespace CyclopsLogger.Tests
{
    public class StartTests
    {
        // WPF resolves App.xaml's StartupUri from the application root, so it must name a page the build holds.
        [Fact]
        public void StartupUri_NamesAWindowTheBuildHolds()
        {
            string startupUri = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App.xaml")).Root.Attribute("StartupUri").Value;
            Assembly program = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CyclopsLogger.exe"));

            using (ResourceReader reader = new ResourceReader(program.GetManifestResourceStream("CyclopsLogger.g.resources")))
            {
                // Compiled pages are keyed in lower case with .baml in place of .xaml, so
                // "Views/Main.xaml" is sought as "views/main.baml".
                Assert.Contains(Path.ChangeExtension(startupUri, ".baml").ToLowerInvariant(), reader.Cast<DictionaryEntry>().Select(e => (string)e.Key));
            }
        }
    }
}
