/*
 * The tables the diffusion windows show: Maxwell–Stefan diffusivities of each pair, Fick diffusion
 * coefficients and the thermodynamic factor matrix, a row per phase and component, and the
 * self-diffusion coefficients of the pure components. Rows are refilled in place, so a grid handed
 * the rows once follows every run; the headers name the value columns as the windows parse them,
 * "D(i,j)" and "D(i,k)"/"Γ(i,k)" with k the column's component; ToString gives tab-separated text
 * for the clipboard.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ThermoFAST.Physical;

namespace ThermoFAST.Diffusion
{
    /// <summary>
    /// Rows of diffusion output with their column headers.
    /// </summary>
    public abstract class DiffusionTable<TRow>
    {
        private readonly Func<TRow, IEnumerable<string>> cells;

        /// <summary>The rows, refilled in place by each calculation.</summary>
        public ObservableCollection<TRow> Items { get; } = new ObservableCollection<TRow>();

        /// <summary>The column headers: the names first, then the value columns.</summary>
        public string[] ColumnNames { get; protected set; }

        /// <summary>The number of columns.</summary>
        public int ColumnCount => ColumnNames.Length;

        /// <summary>Makes an empty table with its headers; cells gives a row's text, names then values.</summary>
        protected DiffusionTable(string[] columnNames, Func<TRow, IEnumerable<string>> cells)
        {
            ColumnNames = columnNames;
            this.cells = cells;
        }

        /// <summary>Replaces the headers and the rows.</summary>
        internal void Fill(string[] columnNames, IEnumerable<TRow> rows)
        {
            Items.Clear();
            ColumnNames = columnNames;
            foreach (var row in rows)
                Items.Add(row);
        }

        /// <summary>The table as tab-separated lines, headers first.</summary>
        public override string ToString() =>
            string.Join("\t", ColumnNames) + string.Concat(Items.Select(row => "\n" + string.Join("\t", cells(row))));

        /// <summary>Values as the tables show them.</summary>
        protected static IEnumerable<string> Format(IEnumerable<double> values) => values.Select(value => Validation.FormatDouble(value));
    }

    /// <summary>
    /// The Maxwell–Stefan diffusivity of each pair of components in each phase.
    /// </summary>
    public class MSDiffusionCoefficientTable : DiffusionTable<MSDiffusionCoefficientRow>
    {
        public MSDiffusionCoefficientTable()
            : base(new[] { "Phase", "Component 1", "Component 2", "D(i,j)" },
                row => new[] { row.PhaseName, row.ComponentName1, row.ComponentName2 }.Concat(Format(new[] { row.Dij })))
        {
        }
    }

    /// <summary>
    /// The Fick diffusion coefficients of each phase, a row per independent component; for a pure
    /// component its self-diffusion coefficient.
    /// </summary>
    public class FickDiffusionCoefficientTable : DiffusionTable<FickDiffusionCoefficientRow>
    {
        public FickDiffusionCoefficientTable()
            : base(new[] { "Phase", "Component" }, row => new[] { row.PhaseName, row.ComponentName }.Concat(Format(row.Values)))
        {
        }
    }

    /// <summary>
    /// The thermodynamic factor matrix of each phase, a row per independent component.
    /// </summary>
    public class ThermodynamicFactorTable : DiffusionTable<ThermodynamicFactorRow>
    {
        public ThermodynamicFactorTable()
            : base(new[] { "Phase", "Component" }, row => new[] { row.PhaseName, row.ComponentName }.Concat(Format(row.Values)))
        {
        }
    }

    /// <summary>
    /// The self-diffusion coefficient of each pure component, in a diffusivity unit that
    /// UpdateUnits changes.
    /// </summary>
    public class SelfDiffusionCoefficientTable : DiffusionTable<FickDiffusionCoefficientRow>
    {
        private Unit unit;

        /// <summary>Makes an empty table whose values are in the diffusivity unit of units.</summary>
        public SelfDiffusionCoefficientTable(UnitSet units)
            : base(new[] { "Phase", "Component", "Self-Diffusion Coefficient" },
                row => new[] { row.PhaseName, row.ComponentName }.Concat(Format(row.Values)))
        {
            unit = units.DiffusivityUnit;
        }

        /// <summary>Converts every value to the diffusivity unit of units, replacing each row.</summary>
        public void UpdateUnits(UnitSet units)
        {
            for (int i = 0; i < Items.Count; i++)
            {
                var row = new FickDiffusionCoefficientRow(Items[i].PhaseName, Items[i].ComponentName, Items[i].Values.Count);
                for (int j = 0; j < row.Values.Count; j++)
                    row.Values[j] = Unit.Convert(Items[i].Values[j], unit, units.DiffusivityUnit);
                Items[i] = row;
            }
            unit = units.DiffusivityUnit;
        }
    }

    /// <summary>
    /// The Maxwell–Stefan diffusivity of a pair of components in a phase.
    /// </summary>
    public class MSDiffusionCoefficientRow
    {
        public string PhaseName { get; set; }
        public string ComponentName1 { get; set; }
        public string ComponentName2 { get; set; }
        public double Dij { get; set; }
    }

    /// <summary>
    /// A component's row of Fick diffusion coefficients in a phase.
    /// </summary>
    public class FickDiffusionCoefficientRow
    {
        /// <summary>Makes a row of valueCount values, NaN until set.</summary>
        public FickDiffusionCoefficientRow(string phaseName, string componentName, int valueCount)
        {
            PhaseName = phaseName;
            ComponentName = componentName;
            Values = Enumerable.Repeat(double.NaN, valueCount).ToList();
        }

        public string PhaseName { get; }
        public string ComponentName { get; }
        public List<double> Values { get; }
    }

    /// <summary>
    /// A component's row of the thermodynamic factor matrix in a phase.
    /// </summary>
    public class ThermodynamicFactorRow
    {
        public string PhaseName { get; set; }
        public string ComponentName { get; set; }
        public double[] Values { get; set; }
    }
}
