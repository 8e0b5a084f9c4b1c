/*
 * The straight p–T path that the solid precipitation, solubility, freezing propensity and phase
 * property curves share: its start (minimum) and end (maximum) pressure and temperature, kept in
 * MPa and K and read and written in the user's units, its number of points, spread evenly from
 * start to end, and the variable the curves are plotted against.
 */
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Physical;

namespace ThermoFAST.Solid
{
    public partial class Calculator
    {
        private double minPressure = 0.101325, maxPressure = 0.101325, minTemperature = 200, maxTemperature = 300;
        private int solidFormationPointCount = 50;
        private SolidFormationPlotVariableType solidFormationPlotVariable;

        /// <summary>Pressure at the start of the path, in the user's pressure unit.</summary>
        public double SolidFormationMinPressure { get => FromMegapascals(minPressure); set => Set(ref minPressure, ToMegapascals(value)); }

        /// <summary>Pressure at the end of the path, in the user's pressure unit.</summary>
        public double SolidFormationMaxPressure { get => FromMegapascals(maxPressure); set => Set(ref maxPressure, ToMegapascals(value)); }

        /// <summary>Temperature at the start of the path, in the user's temperature unit.</summary>
        public double SolidFormationMinTemperature { get => FromKelvin(minTemperature); set => Set(ref minTemperature, ToKelvin(value)); }

        /// <summary>Temperature at the end of the path, in the user's temperature unit.</summary>
        public double SolidFormationMaxTemperature { get => FromKelvin(maxTemperature); set => Set(ref maxTemperature, ToKelvin(value)); }

        /// <summary>Number of points of the path, start and end included.</summary>
        public int SolidFormationPointCount { get => solidFormationPointCount; set => Set(ref solidFormationPointCount, value); }

        /// <summary>The variable the curves are plotted against.</summary>
        public SolidFormationPlotVariableType SolidFormationPlotVariable { get => solidFormationPlotVariable; set => Set(ref solidFormationPlotVariable, value); }

        /// <summary>The points of the path, as pressure (MPa) and temperature (K).</summary>
        internal IList<(double Pressure, double Temperature)> SolidFormationPath() => Enumerable.Range(0, SolidFormationPointCount).Select(i =>
        {
            double f = SolidFormationPointCount > 1 ? (double)i / (SolidFormationPointCount - 1) : 0;
            return (minPressure + (maxPressure - minPressure) * f, minTemperature + (maxTemperature - minTemperature) * f);
        }).ToList();

        /// <summary>
        /// Whether the mixture and the path allow a curve of at least minimumPoints points (and,
        /// where needsSolidFormer, a component that can freeze); queues a message for each fault.
        /// </summary>
        internal bool IsSolidFormationPathValid(int minimumPoints, bool needsSolidFormer)
        {
            var mixture = calculator.UserMixture;
            bool valid = true;
            if (mixture.Count == 0 || !(mixture.TotalWeight > 0))
                valid = Fault("The mixture needs components with amounts.");
            if (!CurveLimits.IsPointCountValid(SolidFormationPointCount, minimumPoints, 2000))
                valid = Fault(CurveLimits.PointCountError(minimumPoints, "Number of points", 2000));
            if (!(minPressure > 0 && maxPressure > 0 && minTemperature > 0 && maxTemperature > 0))
                valid = Fault("The pressures and temperatures of the path must be numbers above zero (absolute).");
            else if (SolidFormationPointCount > 1 && minPressure == maxPressure && minTemperature == maxTemperature)
                valid = Fault("The start and end of a path of more than one point must differ in pressure or temperature.");
            if (needsSolidFormer && !mixture.Items.Any(c => c.CanFormSolid && c.Weight > 0))
                valid = Fault("No component of the mixture can freeze: tick Can Freeze for the components that may form a solid.");
            return valid;
        }

        private double FromMegapascals(double value) => Unit.Convert(value, Unit.Megapascals, calculator.UserUnits.PressureUnit);

        private double ToMegapascals(double value) => Unit.Convert(value, calculator.UserUnits.PressureUnit, Unit.Megapascals);

        private double FromKelvin(double value) => Unit.Convert(value, Unit.Kelvin, calculator.UserUnits.TemperatureUnit);

        private double ToKelvin(double value) => Unit.Convert(value, calculator.UserUnits.TemperatureUnit, Unit.Kelvin);
    }
}
