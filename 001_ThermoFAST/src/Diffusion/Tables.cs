/*
 * The tables the diffusion windows show: Maxwell–Stefan diffusivities of each pair, Fick diffusion
 * coefficients and the thermodynamic factor matrix, a row per phase and component, and the
 * self-diffusion coefficients of the pure components. Rows are refilled in place, so a grid handed
 * the rows once follows every run (they are the flash tables' OutputTable); the headers name the
 * value columns as the windows parse them, "D(i,j)" and "D(i,k)"/"Γ(i,k)" with k the column's
 * component; ToString gives tab-separated text for the clipboard.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Physical;

namespace ThermoFAST.Diffusion
{
    /// <summary>
    /// Rows of diffusion output with their column headers, which a new table already holds.
    /// </summary>
    public abstract class DiffusionTable<TRow> : Flash.OutputTable<TRow>
    {
        /// <summary>
        /// Makes an empty table with its headers; name gives a row's name cells joined by tabs,
        /// values its values.
        /// </summary>
        protected DiffusionTable(string[] columnNames, Func<TRow, string> name, Func<TRow, IEnumerable<double>> values)
            : base(name, values)
        {
            Fill(columnNames, Enumerable.Empty<TRow>());
        }
    }

    /// <summary>
    /// The Maxwell–Stefan diffusivity of each pair of components in each phase.
    /// </summary>
    public class MSDiffusionCoefficientTable : DiffusionTable<MSDiffusionCoefficientRow>
    {
        public MSDiffusionCoefficientTable()
            : base(new[] { "Phase", "Component 1", "Component 2", "D(i,j)" },
                row => row.PhaseName + "\t" + row.ComponentName1 + "\t" + row.ComponentName2, row => new[] { row.Dij })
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
            : base(new[] { "Phase", "Component" }, row => row.PhaseName + "\t" + row.ComponentName, row => row.Values)
        {
        }
    }

    /// <summary>
    /// The thermodynamic factor matrix of each phase, a row per independent component.
    /// </summary>
    public class ThermodynamicFactorTable : DiffusionTable<ThermodynamicFactorRow>
    {
        public ThermodynamicFactorTable()
            : base(new[] { "Phase", "Component" }, row => row.PhaseName + "\t" + row.ComponentName, row => row.Values)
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
                row => row.PhaseName + "\t" + row.ComponentName, row => row.Values)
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
