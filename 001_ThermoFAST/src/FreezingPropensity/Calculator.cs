/*
 * The freezing propensity curves: for each component of the user mixture that can freeze, at each
 * point of the solid calculator's p–T path, ln(x / xsat), the logarithm of its liquid mole
 * fraction in the mixture's flash over its solubility as a pure solid. Above zero the fluid is
 * supersaturated in the component, which would freeze; below zero it stays fluid.
 */
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Physical;
using ThermoFAST.Solid;

namespace ThermoFAST.FreezingPropensity
{
    /// <summary>
    /// Calculates the freezing propensity of each solid-forming component along the solid
    /// calculator's path.
    /// </summary>
    public class Calculator : PathCalculator<double[]>
    {
        private Mixture.MixtureComponent[] components = new Mixture.MixtureComponent[0];

        /// <summary>Makes the calculator of a controller, whose mixture, units, messages and path it uses.</summary>
        public Calculator(TFCalculator controller) : base(controller, 1, true)
        {
        }

        /// <summary>The propensities at each point of the path, one column per solid-forming component.</summary>
        public FreezingPropensityDataTable FreezingPropensityDataTable { get; } = new FreezingPropensityDataTable();

        protected override bool Prepare()
        {
            components = controller.UserMixture.Items.Where(c => c.CanFormSolid).ToArray();
            return true;
        }

        /// <summary>The propensity of each solid-forming component.</summary>
        protected override double[] Calculate(double p, double t) =>
            Wrapper.FreezingPropensity(p, t, controller.UserMixture.DllComponentCount, out double[] values, controller.Messages)
                ? components.Select(c => values[c.DllIndex - 1]).ToArray() : null;

        protected override void Fill(IList<(double Pressure, double Temperature, double[] Result)> results, UnitSet units)
        {
            var table = FreezingPropensityDataTable;
            table.ComponentNames = components.Select(c => c.Alias).ToList();
            table.Fill(new[] { units.TemperatureHeader, units.PressureHeader }.Concat(table.ComponentNames).ToArray(), results.Select(r =>
                new FreezingPropensityRow(UserTemperature(r.Temperature, units), UserPressure(r.Pressure, units), r.Result)));
        }

        protected override void Clear() => FreezingPropensityDataTable.Clear();
    }

    /// <summary>
    /// The propensities along the path: temperature and pressure, then one column per
    /// solid-forming component.
    /// </summary>
    public class FreezingPropensityDataTable : Flash.OutputTable<FreezingPropensityRow>
    {
        /// <summary>Makes the empty table.</summary>
        public FreezingPropensityDataTable() : base(row => Validation.FormatDouble(row.Temperature), row => new[] { row.Pressure }.Concat(row.Propensities))
        {
        }

        /// <summary>The solid-forming components, in column order.</summary>
        public IList<string> ComponentNames { get; internal set; } = new List<string>();

        /// <summary>The number of solid-forming components.</summary>
        public int ComponentCount => ComponentNames.Count;
    }

    /// <summary>
    /// One point of the path, in the user's units, with the propensity of each solid-forming
    /// component.
    /// </summary>
    public class FreezingPropensityRow
    {
        public double Temperature { get; }

        public double Pressure { get; }

        public double[] Propensities { get; }

        public FreezingPropensityRow(double temperature, double pressure, double[] propensities)
        {
            Temperature = temperature;
            Pressure = pressure;
            Propensities = propensities;
        }
    }
}
