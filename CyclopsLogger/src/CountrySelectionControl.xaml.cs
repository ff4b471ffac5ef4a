/*
 * User control with two bindable dependency properties, a table of countries and a selected
 * country string, both null until set. GetData loads a table from an XML resource embedded in the
 * assembly. PrintValues writes a data set to the debug output.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using System.Data;
using System.Diagnostics;

namespace CyclopsLogger
{
    /// <summary>
    /// Interaction logic for CountrySelectionControl.xaml
    /// </summary>
    public partial class CountrySelectionControl : System.Windows.Controls.UserControl
    {
        #region Dependency Properties
        /// <summary>
        /// overrides Countries dependency Property
        /// </summary>
        public static readonly DependencyProperty CountriesProperty =
            DependencyProperty.Register(
                "Countries",
                typeof(DataTable),
                typeof(CountrySelectionControl),
                new UIPropertyMetadata(null));


        /// <summary>
        /// overrides SelectedCountry dependency Property
        /// </summary>
        public static readonly DependencyProperty SelectedCountryProperty =
            DependencyProperty.Register(
                "SelectedCountry",
                typeof(string),
                typeof(CountrySelectionControl),
                new UIPropertyMetadata(null));
        #endregion

        #region Properties
        /// <summary>
        /// Wraps CountriesProperty so bindings and code share one value; the cast in the getter
        /// returns null until a table is set.
        /// </summary>
        public DataTable Countries
        {
            get { return (DataTable)GetValue(CountriesProperty); }
            set { SetValue(CountriesProperty, value); }
        }

        /// <summary>
        /// Wraps SelectedCountryProperty, whose registered default is null.
        /// </summary>
        public string SelectedCountry
        {
            get { return (string)GetValue(SelectedCountryProperty); }
            set { SetValue(SelectedCountryProperty, value); }
        }
        #endregion
        #region Constructors
        public CountrySelectionControl()
        {
            InitializeComponent();
        }
        #endregion
        #region Class Methods 
        /// <summary>
        /// Gets the data from the embedded xml file
        /// </summary>
        /// <returns></returns>
        public DataTable GetData()
        {
            DataSet dsInput = new DataSet();

            // The name must match the embedded resource's manifest name exactly; the using block
            // disposes the stream once ReadXml has read it.
            using (Stream stream = typeof(CountrySelectionControl).Assembly.
                GetManifestResourceStream("CyclopsLogger.countries.xml"))
            {
                dsInput.ReadXml(stream);
            } 

            // Returns only the first table the XML produced; any further tables are dropped.
            return dsInput.Tables[0];
        }

        /// <summary>
        /// Writes each table name, then every cell of every row followed by a space, with no line
        /// break between rows; Debug output appears only in builds where DEBUG is defined.
        /// </summary>
        private void PrintValues(DataSet dataSet, String label)
        {
            Debug.WriteLine(label + ": ");
            foreach (DataTable dt in dataSet.Tables)
            {
                Debug.WriteLine("  " + dt.TableName);
                foreach (DataRow dr in dt.Rows)
                {
                    foreach (DataColumn dc in dt.Columns)
                    {
                        Debug.Write(dr[dc] + " ");
                    }
                }
            }
        }
        #endregion 
    }
}
