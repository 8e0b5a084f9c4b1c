/*
 * The tables of calculation output that the result grids show: rows refilled in place, so a grid
 * handed the rows once follows every run; the column headers; and tab-separated text for the
 * clipboard. The row kinds are those the grids bind: phase amounts, component fractions per
 * phase, fugacities with the coefficients per phase, and named properties per phase.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ThermoFAST.Flash
{
    /// <summary>
    /// A table of output rows with its column headers.
    /// </summary>
    public class OutputTable<TRow>
    {
        private readonly Func<TRow, IEnumerable<double>> values;
        private readonly Func<TRow, string> name;

        /// <summary>The rows, refilled in place by each calculation.</summary>
        public ObservableCollection<TRow> Items { get; } = new ObservableCollection<TRow>();

        /// <summary>The column headers: the row name column first, then the value columns.</summary>
        public string[] ColumnNames { get; private set; } = new string[0];

        /// <summary>The number of columns.</summary>
        public int ColumnCount => ColumnNames.Length;

        /// <summary>Makes a table whose rows show a name and then values.</summary>
        public OutputTable(Func<TRow, string> name, Func<TRow, IEnumerable<double>> values)
        {
            this.name = name;
            this.values = values;
        }

        /// <summary>Replaces the headers and the rows.</summary>
        public void Fill(string[] columnNames, IEnumerable<TRow> rows)
        {
            Items.Clear();
            ColumnNames = columnNames;
            foreach (var row in rows)
                Items.Add(row);
        }

        /// <summary>Removes the rows; the headers stay.</summary>
        public void Clear() => Items.Clear();

        /// <summary>The table as tab-separated lines, headers first.</summary>
        public override string ToString() => string.Join("\t", ColumnNames) + string.Concat(Items.Select(row =>
            "\n" + string.Join("\t", new[] { name(row) }.Concat(values(row).Select(value => Validation.FormatDouble(value))))));
    }

    /// <summary>
    /// A phase and the share of the feed it holds.
    /// </summary>
    public class PhaseAmountRow
    {
        public string Phase { get; set; }
        public double MoleFraction { get; set; }
        public double MassFraction { get; set; }
    }

    /// <summary>
    /// A component's fractions: [0] in the whole feed, [k] in phase k.
    /// </summary>
    public class CompositionRow
    {
        public string ComponentName { get; set; }
        public double[] Fractions { get; set; }
    }

    /// <summary>
    /// A component's fugacity and its fugacity coefficient in each phase.
    /// </summary>
    public class FugacityRow
    {
        public string ComponentName { get; set; }
        public double Fugacity { get; set; }
        public double[] FugacityCoefficients { get; set; }
    }

    /// <summary>
    /// A property, headed with its unit, and its value in each phase.
    /// </summary>
    public class PhasePropertyRow
    {
        public string NameWithUnit { get; set; }
        public double[] Values { get; set; }
    }
}
