/*
 * The result tables that the calculation tabs show and copy: rows that are refilled in place, so a
 * grid bound once to Items follows each run, the column headers, and tab-separated text for the
 * clipboard (the headers, then one line per row). The row types hold the cells by name for the
 * grids' bindings: a component's fractions in each phase, a property's value in each phase, and
 * the properties of a hydrate phase.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ThermoFAST
{
    /// <summary>
    /// A table of calculation results whose rows are refilled in place.
    /// </summary>
    public class OutputTable<TRow>
    {
        /// <summary>The rows, in display order.</summary>
        public ObservableCollection<TRow> Items { get; } = new ObservableCollection<TRow>();

        /// <summary>The column headers.</summary>
        public string[] ColumnNames { get; private set; } = new string[0];

        /// <summary>The number of columns.</summary>
        public int ColumnCount => ColumnNames.Length;

        /// <summary>Replaces the headers and the rows.</summary>
        public void Fill(string[] columnNames, IEnumerable<TRow> rows)
        {
            Items.Clear();
            ColumnNames = columnNames;
            foreach (var row in rows) Items.Add(row);
        }

        /// <summary>Removes the rows and the headers.</summary>
        public virtual void Clear()
        {
            Items.Clear();
            ColumnNames = new string[0];
        }

        /// <summary>The headers and the rows as tab-separated lines, for the clipboard.</summary>
        public override string ToString() =>
            string.Join("\n", new[] { string.Join("\t", ColumnNames) }.Concat(Items.Select(row => row.ToString())));
    }

    /// <summary>
    /// A table of phase properties whose value columns each belong to a phase of a known type.
    /// </summary>
    public class PhasePropertiesTable : OutputTable<PhasePropertyRow>
    {
        /// <summary>
        /// The Enum.PhaseType value of the phase of each column, indexed like ColumnNames (0 for
        /// the name column).
        /// </summary>
        public int[] ColumnPhaseTypeIds { get; set; } = new int[0];

        /// <summary>Removes the rows, the headers and the phase types.</summary>
        public override void Clear()
        {
            base.Clear();
            ColumnPhaseTypeIds = new int[0];
        }
    }

    /// <summary>
    /// A component's mole or mass fractions: [0] in the whole feed, [k] in phase k.
    /// </summary>
    public class PhaseCompositionRow
    {
        public string ComponentName { get; }

        public double[] Fractions { get; }

        public PhaseCompositionRow(string componentName, double[] fractions)
        {
            ComponentName = componentName;
            Fractions = fractions;
        }

        public override string ToString() => ComponentName + "\t" + string.Join("\t", Fractions.Select(x => Validation.FormatDouble(x)));
    }

    /// <summary>
    /// A property, named with its unit, and its value in each phase.
    /// </summary>
    public class PhasePropertyRow
    {
        public string NameWithUnit { get; }

        public double[] Values { get; }

        public PhasePropertyRow(string nameWithUnit, double[] values)
        {
            NameWithUnit = nameWithUnit;
            Values = values;
        }

        public override string ToString() => NameWithUnit + "\t" + string.Join("\t", Values.Select(x => Validation.FormatDouble(x)));
    }

    /// <summary>
    /// The properties of one hydrate phase; each property is a column of the grid.
    /// </summary>
    public class HydratePropertiesRow
    {
        public string Phase { get; }

        public string Structure { get; }

        public double SmallCageOccupancy { get; }

        public double LargeCageOccupancy { get; }

        public double HydrationNumber { get; }

        public HydratePropertiesRow(string phase, string structure, double smallCageOccupancy, double largeCageOccupancy, double hydrationNumber)
        {
            Phase = phase;
            Structure = structure;
            SmallCageOccupancy = smallCageOccupancy;
            LargeCageOccupancy = largeCageOccupancy;
            HydrationNumber = hydrationNumber;
        }

        public override string ToString() => string.Join("\t", Phase, Structure, Validation.FormatDouble(SmallCageOccupancy),
            Validation.FormatDouble(LargeCageOccupancy), Validation.FormatDouble(HydrationNumber));
    }
}
