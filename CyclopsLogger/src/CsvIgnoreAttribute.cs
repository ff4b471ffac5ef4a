using System;

namespace CyclopsLogger
{
    /// <summary>
    /// If a field/property has this attribute its value is ignored when writing a csv file.
    /// </summary>
    public class CsvIgnoreAttribute : Attribute
    {
        /// <summary>
        /// Takes no arguments, because the attribute only marks a member to be left out.
        /// </summary>
        public CsvIgnoreAttribute() : base()
        {
            // Empty constructor
        }
    }
}
