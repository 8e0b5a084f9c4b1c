using System.Collections.ObjectModel;
using System.Linq;
using ThermoFAST.Mixture;

namespace ThermoFAST.ComponentAttributes
{
    /// <summary>
    /// Represents a series table (7 x N array) of ideal-gas heat capacity
    /// coefficients for N mixture components at seven polynomial degrees.
    /// The ComponentName attribute is encoded as a set of n columns, one per mixture component
    /// </summary>
    public class Cp0SeriesTable
    {
        private readonly TFCalculator calculator;
        /// <summary>
        /// Returns the number of rows in this table
        /// </summary>
        public int RowCount => this.Items.Count;
        /// <summary>
        /// Returns the number of columns in this table
        /// </summary>
        public int ColumnCount => this.ColumnNames.Length;
        /// <summary>
        /// A dynamic array contaning the series matrix rows
        /// </summary>
        public ObservableCollection<Cp0SeriesRow> Items { get; } = new ObservableCollection<Cp0SeriesRow>();
        /// <summary>
        /// The name of each of the table's columns
        /// </summary>
        public string[] ColumnNames { get; private set; } = new string[0];
        /// <summary>
        /// Class constructor
        /// </summary>
        /// <param name="calculator"></param>
        public Cp0SeriesTable(TFCalculator calculator)
        {
            this.calculator = calculator;
        }
        /// <summary>
        /// Populates the series table with the ideal-gas heat capacity coefficients
        /// for the mixture components
        /// </summary>
        public void Populate()
        {
            // Get the mixture size:
            int n = this.calculator.UserMixture.Count;
            // Existing rows are cleared before ColumnNames is replaced, so no old row stays
            // alongside the new column layout.
            this.Items.Clear();
            // Update the column names:
            this.ColumnNames = new string[1 + n]; // 1 for index column plus 1 column per mixture component
            // Column 0 is the index column, so component k appears in column k + 1 and ColumnCount
            // is always the number of components plus one.
            this.ColumnNames[0] = "Index";
            for (int j = 0; j < n; j++)
                this.ColumnNames[j + 1] = this.calculator.UserMixture.Items[j].Alias;
            var value = new double[n][];
            // Retrieve the value of each mixture component's attribute and replace override values if necessary:
            for (int k = 0; k < n; k++)
            {
                MixtureComponent component = this.calculator.UserMixture.Items[k];
                // Check if this component has an override:
                if (this.calculator.UserMixture.Cp0SeriesOverrides.TryGetValue(component.Alias, out var o))
                {
                    // An override replaces the component's whole coefficient array, not individual
                    // degrees, and it is matched by alias, so overrides keyed by a different alias
                    // are ignored.
                    value[k] = o.OverrideValue;
                }
                else
                {
                    // Use the component's default coefficients:
                    value[k] = component.FluidComponent.PolynomialHeatCapacityCoefficients;
                }
            }
            // Create the rows of the table:
            for (int i = 0; i < 7; i++)
            {
                // This transposes the per-component arrays into per-degree rows: with two
                // components, row 2 holds {value[0][2], value[1][2]}.
                var rowData = new double[n];
                for (int k = 0; k < n; k++)
                {
                    // Each component's coefficient array is read at indices 0..6, so every default
                    // or override array needs at least seven entries; a shorter one throws
                    // IndexOutOfRangeException here.
                    rowData[k] = value[k][i]; // Store ith-component data
                }
                // The row index is the polynomial degree 0..6, so RowCount is always 7 after
                // Populate and zero after Clear or before the first Populate.
                this.Items.Add(new Cp0SeriesRow(i, rowData));
            }
        }
        /// <summary>
        /// Clears the heat capacity series table
        /// </summary>
        public void Clear()
        {
            // Only the rows are removed; ColumnNames keeps the last populated components, so
            // ToString still writes the header line.
            this.Items.Clear();
        }
        /// <summary>
        /// Converts the table to a human-readable string through a concatenation of '\t'- and '\n'-delineated values for all table rows
        /// </summary>
        public override string ToString()
        {
            string s = string.Join("\t", this.ColumnNames);
            foreach (var row in this.Items)
                s += string.Format("\n{0}\t{1}", row.Index, string.Join("\t", row.Values.Select(x => Validation.FormatDouble(x, string.Empty))));
            return s;
        }
        /// <summary>
        /// Retrieves a string vector containing RowCount * ColumnCount elements that represents the table
        /// </summary>
        /// <returns>The row indices and row values for all table cells</returns>
        public string[] ToStringVector()
        {
            int n = this.RowCount;
            int m = this.ColumnCount;
            var data = new string[n * m];
            for (int i = 0; i < n; i++)
            {
                // Cells are laid out row-major with ColumnCount cells per row; with three
                // components (m = 4), row 2 starts at cell 8.
                int c = i * m;
                var row = this.Items[i];
                data[c] = row.Index.ToString();
                // Set each row element to its string representation
                for (int j = 0; j < m - 1; j++)
                {
                    // Value j goes into column j + 1 because column 0 holds the row index; here a
                    // "-" placeholder is passed to FormatDouble, while ToString passes an empty
                    // string.
                    data[c + j + 1] = Validation.FormatDouble(row.Values[j], "-");
                }
            }
            return data;
        }
    }
    /// <summary>
    /// Represents a mixture component's heat-capacity coefficient override
    /// </summary>
    public class Cp0SeriesOverride
    {
        /// <summary>
        /// The alias name of the mixture component
        /// </summary>
        public string ComponentName { get; set; }
        /// <summary>
        /// Returns the default value of the heat-capacity coefficients of this component
        /// </summary>
        public double[] DefaultValue { get; set; }
        /// <summary>
        /// The override heat-capacity coefficients for this mixture component
        /// </summary>
        public double[] OverrideValue { get; set; }
        /// <summary>
        /// Class constructor
        /// </summary>
        public Cp0SeriesOverride(string componentName, double[] defaultValue, double[] overrideValue)
        {
            this.ComponentName = componentName;
            this.DefaultValue = defaultValue;
            this.OverrideValue = overrideValue;
        }
    }
}
