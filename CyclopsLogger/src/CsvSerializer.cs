using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;

namespace CyclopsLogger
{
    /// <summary>
    /// Writes and reads a collection of T as CSV: a header row with the names of T's public
    /// read/write properties (those marked [CsvIgnore] left out), then one row per item. Values
    /// are written culture-invariant (dates round-trip, enums by name); fields holding a comma,
    /// quote or line break are quoted. Reading matches columns to properties by header name, and
    /// an empty field leaves the property at its default.
    /// </summary>
    public class CsvSerializer<T> where T : new()
    {
        private readonly PropertyInfo[] _properties;

        public CsvSerializer()
        {
            _properties = typeof(T).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0
                    && !p.IsDefined(typeof(CsvIgnoreAttribute), true))
                .ToArray();
        }

        public void Serialize(Stream stream, IEnumerable<T> data)
        {
            using (StreamWriter writer = new StreamWriter(stream, new UTF8Encoding(false), 1024, true))
            {
                writer.Write(string.Join(",", _properties.Select(p => Quote(p.Name))) + "\r\n");
                foreach (T item in data)
                {
                    writer.Write(string.Join(",", _properties.Select(p => Quote(ToText(p.GetValue(item, null))))) + "\r\n");
                }
            }
        }

        public IList<T> Deserialize(Stream stream)
        {
            List<T> result = new List<T>();
            string text;
            using (StreamReader reader = new StreamReader(stream, Encoding.UTF8, true, 1024, true))
            {
                text = reader.ReadToEnd();
            }
            List<List<string>> rows = ReadRows(text);
            if (rows.Count == 0)
                return result;

            PropertyInfo[] columns = rows[0].Select(name => _properties.FirstOrDefault(p => p.Name == name)).ToArray();
            foreach (List<string> row in rows.Skip(1))
            {
                T item = new T();
                for (int i = 0; i < row.Count && i < columns.Length; i++)
                {
                    if (columns[i] != null && row[i].Length > 0)
                        columns[i].SetValue(item, FromText(row[i], columns[i].PropertyType), null);
                }
                result.Add(item);
            }
            return result;
        }

        private static string ToText(object value)
        {
            if (value == null) return string.Empty;
            if (value is DateTime) return ((DateTime)value).ToString("o", CultureInfo.InvariantCulture);
            if (value is float) return ((float)value).ToString("R", CultureInfo.InvariantCulture);
            if (value is double) return ((double)value).ToString("R", CultureInfo.InvariantCulture);
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private static object FromText(string text, Type type)
        {
            if (type.IsEnum) return Enum.Parse(type, text);
            if (type == typeof(DateTime)) return DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            return Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
        }

        private static string Quote(string field)
        {
            if (field.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0)
                return field;
            return "\"" + field.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// Splits CSV text into rows of fields; quoted fields may hold commas, doubled quotes and
        /// line breaks. Blank lines are skipped.
        /// </summary>
        private static List<List<string>> ReadRows(string text)
        {
            List<List<string>> rows = new List<List<string>>();
            List<string> row = new List<string>();
            StringBuilder field = new StringBuilder();
            bool inQuotes = false;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (inQuotes)
                {
                    if (c == '"' && i + 1 < text.Length && text[i + 1] == '"') { field.Append('"'); i++; }
                    else if (c == '"') inQuotes = false;
                    else field.Append(c);
                }
                else if (c == '"') inQuotes = true;
                else if (c == ',') { row.Add(field.ToString()); field.Clear(); }
                else if (c == '\r' || c == '\n')
                {
                    if (c == '\r' && i + 1 < text.Length && text[i + 1] == '\n') i++;
                    row.Add(field.ToString()); field.Clear();
                    if (row.Count > 1 || row[0].Length > 0) rows.Add(row);
                    row = new List<string>();
                }
                else field.Append(c);
            }
            if (field.Length > 0 || row.Count > 0)
            {
                row.Add(field.ToString());
                rows.Add(row);
            }
            return rows;
        }
    }
}
