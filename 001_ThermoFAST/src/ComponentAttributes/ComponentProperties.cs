/*
 * The per-component attribute tables of a mixture that the component properties window shows and
 * edits: property rows (one property, one value per component, in the DLL's units), the
 * polynomial ideal-gas heat-capacity terms with a term count per component, and per-component
 * flags. Each row keeps the DLL's own values as defaults, so edits can be told from them and kept
 * as overrides (ComponentPropertyOverride, ComponentFlagOverride, by component alias). Tables
 * copy to tab-separated text and read it back.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;

namespace ThermoFAST.ComponentAttributes
{
    /// <summary>
    /// One component property (DLL attribute id) with a value per mixture component.
    /// </summary>
    public class ComponentPropertyRow
    {
        public ComponentPropertyRow(int propertyIndex, string propertyName, string unit, IEnumerable<double> values)
        {
            PropertyIndex = propertyIndex;
            PropertyName = propertyName;
            Unit = unit;
            Values = new ObservableCollection<double>(values);
            DefaultValues = Values.ToArray();
        }

        /// <summary>The DLL attribute id.</summary>
        public int PropertyIndex { get; }

        public string PropertyName { get; }

        /// <summary>The unit the values are in (the DLL's).</summary>
        public string Unit { get; }

        public string UnitShortName => Unit;

        /// <summary>The values by component index; edited in the grids.</summary>
        public ObservableCollection<double> Values { get; }

        /// <summary>The DLL's values, before the user's overrides.</summary>
        public double[] DefaultValues { get; internal set; }
    }

    /// <summary>
    /// Term i of the ideal-gas heat-capacity polynomial (Cp = Σ aᵢ Tⁱ), a coefficient per component.
    /// </summary>
    public class PolynomialHeatCapacityRow : ComponentPropertyRow
    {
        public PolynomialHeatCapacityRow(int index, IEnumerable<double> values)
            : base(1, "a" + index, "J/(mol K)", values)
        {
            Index = index;
        }

        public int Index { get; }
    }

    /// <summary>
    /// A user's value of one component property, with the DLL's own.
    /// </summary>
    public class ComponentPropertyOverride
    {
        public ComponentPropertyOverride(string componentName, int propertyIndex, double defaultValue, double overrideValue)
        {
            ComponentName = componentName;
            PropertyIndex = propertyIndex;
            DefaultValue = defaultValue;
            OverrideValue = overrideValue;
        }

        public string ComponentName { get; }
        public int PropertyIndex { get; }
        public double DefaultValue { get; }
        public double OverrideValue { get; }
    }

    /// <summary>
    /// A user's setting of one component flag, with the DLL's own.
    /// </summary>
    public class ComponentFlagOverride
    {
        public ComponentFlagOverride(string componentName, int flagIndex, bool defaultValue, bool overrideValue)
        {
            ComponentName = componentName;
            FlagIndex = flagIndex;
            DefaultValue = defaultValue;
            OverrideValue = overrideValue;
        }

        public string ComponentName { get; }
        public int FlagIndex { get; }
        public bool DefaultValue { get; }
        public bool OverrideValue { get; }
    }

    /// <summary>
    /// A table of component properties: the rows, and the column headers (name, symbol, unit,
    /// then one per component).
    /// </summary>
    public class ComponentPropertyTable
    {
        private readonly string title;

        public ComponentPropertyTable(string title)
        {
            this.title = title;
        }

        public ObservableCollection<ComponentPropertyRow> Items { get; } = new ObservableCollection<ComponentPropertyRow>();

        public string[] ColumnNames { get; internal set; } = { "Property", "Symbol", "Unit" };

        /// <summary>Tab-separated text: a header, then a line per property (name, unit, values).</summary>
        public override string ToString()
            => string.Join("\n", new[] { string.Join("\t", new[] { ColumnNames[0], ColumnNames[2] }.Concat(ColumnNames.Skip(3))) }
                .Concat(Items.Select(row => string.Join("\t", new[] { row.PropertyName, row.Unit }
                    .Concat(row.Values.Select(v => v.ToString("R", CultureInfo.InvariantCulture)))))));

        /// <summary>
        /// Reads values from text in the ToString form: each line names a property of the table
        /// and gives a value per component. Nothing changes unless every line is read; function
        /// then names the table for the message.
        /// </summary>
        public bool TryUpdateFromString(string text, out string function)
        {
            function = title;
            var updates = new List<(ComponentPropertyRow Row, double[] Values)>();
            foreach (var line in (text ?? "").Replace("\r", "").Split('\n').Skip(1).Where(l => l.Trim() != ""))
            {
                var cells = line.Split('\t');
                var row = Items.FirstOrDefault(r => r.PropertyName == cells[0].Trim());
                if (row == null || cells.Length != row.Values.Count + 2) return false;
                var values = new double[row.Values.Count];
                for (int i = 0; i < values.Length; i++)
                    if (!double.TryParse(cells[i + 2], NumberStyles.Float, CultureInfo.InvariantCulture, out values[i]))
                        return false;
                updates.Add((row, values));
            }
            if (updates.Count == 0) return false;
            foreach (var (row, values) in updates)
                for (int i = 0; i < values.Length; i++) row.Values[i] = values[i];
            return true;
        }
    }

    /// <summary>
    /// The polynomial ideal-gas heat-capacity coefficients of the mixture: seven term rows and the
    /// number of terms each component uses.
    /// </summary>
    public class PolynomialHeatCapacityTable
    {
        public ObservableCollection<PolynomialHeatCapacityRow> Items { get; } = new ObservableCollection<PolynomialHeatCapacityRow>();

        /// <summary>The number of terms (0..7) by component index.</summary>
        public int[] TermCounts { get; internal set; } = new int[0];

        /// <summary>
        /// Sets a component's number of terms; the terms dropped become zero.
        /// </summary>
        public void ResizeTerms(int componentIndex, int termCount)
        {
            for (int i = termCount; i < Items.Count; i++) Items[i].Values[componentIndex] = 0;
            TermCounts[componentIndex] = termCount;
        }

        /// <summary>A component's coefficients (its used terms).</summary>
        internal double[] Coefficients(int componentIndex)
            => Items.Take(TermCounts[componentIndex]).Select(row => row.Values[componentIndex]).ToArray();

        /// <summary>Tab-separated text: a line per term (i, then a coefficient per component).</summary>
        public override string ToString()
            => string.Join("\n", Items.Select(row => string.Join("\t", new[] { row.Index.ToString(CultureInfo.InvariantCulture) }
                .Concat(row.Values.Select(v => v.ToString("R", CultureInfo.InvariantCulture))))));
    }

    /// <summary>
    /// A flag per mixture component (a DLL flag id), with the DLL's own values as defaults.
    /// </summary>
    public class ComponentFlagVector
    {
        public ComponentFlagVector(int flagIndex)
        {
            FlagIndex = flagIndex;
        }

        public int FlagIndex { get; }

        /// <summary>The flags by component index; set by the hydrate tab's check boxes.</summary>
        public bool[] Values { get; internal set; } = new bool[0];

        internal bool[] DefaultValues { get; set; } = new bool[0];
    }

    /// <summary>
    /// A row of the Cp0 series table: the coefficients of one polynomial degree, one per component.
    /// </summary>
    public class Cp0SeriesRow
    {
        public Cp0SeriesRow(int index, double[] values)
        {
            Index = index;
            Values = values;
        }

        public int Index { get; }

        public double[] Values { get; }
    }
}
