/*
 * The solubility curve: the solubility of the user mixture's solute, the fraction of it in the
 * rest of the mixture in equilibrium with its pure solid, at each point of the solid calculator's
 * p–T path, in the user's composition unit (a mole or a mass fraction).
 */
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Physical;
using ThermoFAST.Solid;

namespace ThermoFAST.SolubilityCurve
{
    /// <summary>
    /// Calculates the solute's solubility along the solid calculator's path.
    /// </summary>
    public class Calculator : PathCalculator<double[]>
    {
        private int solute;

        /// <summary>Makes the calculator of a controller, whose mixture, units, messages and path it uses.</summary>
        public Calculator(TFCalculator controller) : base(controller, 1, true)
        {
        }

        /// <summary>The solubility at each point of the path.</summary>
        public Flash.OutputTable<SolubilityCurveData> SolubilityCurveDataTable { get; } =
            new Flash.OutputTable<SolubilityCurveData>(row => Validation.FormatDouble(row.Pressure), row => new[] { row.Temperature, row.Solubility });

        protected override bool Prepare()
        {
            var mixture = controller.UserMixture;
            string fault = mixture.Solute == null || !mixture.Items.Contains(mixture.Solute) ? "Choose the solute among the mixture's components."
                : !mixture.Solute.CanFormSolid ? "The solute cannot freeze: tick Can Freeze for it." : null;
            if (fault != null) controller.Messages.Enqueue(new Message.InvalidPhysicalQuantity(fault));
            solute = mixture.Solute?.DllIndex ?? 0;
            return fault == null;
        }

        /// <summary>The solubility as a mole and as a mass fraction.</summary>
        protected override double[] Calculate(double p, double t) =>
            Wrapper.Solubility(solute, p, t, out double z, out double w, controller.Messages) ? new[] { z, w } : null;

        protected override void Fill(IList<(double Pressure, double Temperature, double[] Result)> results, UnitSet units)
        {
            var unit = units.CompositionUnit;
            bool mass = unit.Type == UnitType.MassComposition;
            SolubilityCurveDataTable.Fill(new[] { units.PressureHeader, units.TemperatureHeader, "Solubility / " + unit.ShortName }, results.Select(r =>
                new SolubilityCurveData(UserPressure(r.Pressure, units), UserTemperature(r.Temperature, units),
                    Unit.Convert(r.Result[mass ? 1 : 0], mass ? Unit.KilogramsPerKilogram : Unit.MolesPerMole, unit))));
        }

        protected override void Clear() => SolubilityCurveDataTable.Clear();
    }

    /// <summary>
    /// One point of the curve, in the user's units; each property is a grid column.
    /// </summary>
    public class SolubilityCurveData
    {
        public double Pressure { get; }

        public double Temperature { get; }

        /// <summary>The solute's solubility, in the user's composition unit.</summary>
        public double Solubility { get; }

        public SolubilityCurveData(double pressure, double temperature, double solubility)
        {
            Pressure = pressure;
            Temperature = temperature;
            Solubility = solubility;
        }
    }
}
