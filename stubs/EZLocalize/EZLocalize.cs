// Stand-in for the outside localiser EZLocalizeNS.EZLocalize (assembly EZLocalize), written from
// the program's calls: the constructor and ChangeLanguage.
using System;
using System.IO;
using System.Windows;
using System.Windows.Markup;

namespace EZLocalizeNS
{
    /// <summary>
    /// Loads a language's strings file, &lt;folder&gt;/&lt;code&gt;/&lt;fileName&gt;&lt;extension&gt;
    /// (a XAML ResourceDictionary), into the given ResourceDictionary in place of the previous
    /// language's. A code with no file falls back to the default language.
    /// </summary>
    public class EZLocalize
    {
        private readonly ResourceDictionary _resources;
        private readonly string _defaultLanguage;
        private readonly string _extension;
        private readonly string _folder;
        private readonly string _fileName;
        private ResourceDictionary _loaded;

        /// <param name="resources">Dictionary the strings are merged into, e.g. Application.Current.Resources.</param>
        /// <param name="defaultLanguage">Code loaded now and used when a code has no file.</param>
        /// <param name="extension">File extension; null means ".xaml".</param>
        /// <param name="folder">Languages folder, relative to the program's folder unless rooted.</param>
        /// <param name="fileName">File name without extension, the same for every language.</param>
        public EZLocalize(ResourceDictionary resources, string defaultLanguage, string extension, string folder, string fileName)
        {
            _resources = resources;
            _defaultLanguage = defaultLanguage;
            _extension = extension ?? ".xaml";
            folder = folder.Replace('\\', Path.DirectorySeparatorChar);
            _folder = Path.IsPathRooted(folder) ? folder : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, folder);
            _fileName = fileName;
            ChangeLanguage(defaultLanguage);
        }

        public void ChangeLanguage(string language)
        {
            string path = FilePath(language);
            if (language == null || !File.Exists(path))
            {
                language = _defaultLanguage;
                path = FilePath(language);
            }
            ResourceDictionary strings;
            using (FileStream stream = File.OpenRead(path))
            {
                strings = (ResourceDictionary)XamlReader.Load(stream);
            }
            if (_loaded != null)
                _resources.MergedDictionaries.Remove(_loaded);
            _resources.MergedDictionaries.Add(strings);
            _loaded = strings;
        }

        private string FilePath(string language)
        {
            return Path.Combine(_folder, language ?? "", _fileName + _extension);
        }
    }
}
