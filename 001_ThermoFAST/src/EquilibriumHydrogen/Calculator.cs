/*
 * The equilibrium hydrogen calculator behind the Ortho-Para Hydrogen window: the ortho and para
 * fractions of hydrogen at equilibrium at a number of temperatures spread evenly over a range. Run
 * works on the calling thread and fills the table the window's grid and graph read; a point count
 * out of range, or a failure of the DLL, leaves an error message and the output invalid.
 * Temperatures are kept in kelvin and read and written in the user's temperature unit.
 */
using System;
using System.Linq;
using ThermoFAST.Physical;

namespace ThermoFAST.EquilibriumHydrogen
{
    /// <summary>
    /// Calculates the equilibrium ortho and para fractions of hydrogen over a temperature range.
    /// </summary>
    public class Calculator
    {
        private readonly TFCalculator controller;
        private double minTemperature = 10, maxTemperature = 300;

        /// <summary>Builds the calculator of a controller, whose units and message queue it uses.</summary>
        public Calculator(TFCalculator controller)
        {
            this.controller = controller;
            EquilibriumHydrogenDataTable = new EquilibriumHydrogenDataTable(controller.UserUnits);
        }

        /// <summary>Lowest temperature, in the user's unit.</summary>
        public double MinTemperature
        {
            get => Unit.Convert(minTemperature, Unit.Kelvin, controller.UserUnits.TemperatureUnit);
            set => minTemperature = Unit.Convert(value, controller.UserUnits.TemperatureUnit, Unit.Kelvin);
        }

        /// <summary>Highest temperature, in the user's unit.</summary>
        public double MaxTemperature
        {
            get => Unit.Convert(maxTemperature, Unit.Kelvin, controller.UserUnits.TemperatureUnit);
            set => maxTemperature = Unit.Convert(value, controller.UserUnits.TemperatureUnit, Unit.Kelvin);
        }

        /// <summary>Number of temperatures, 2 to 2000.</summary>
        public int Points { get; set; } = 50;

        /// <summary>True while the table holds results of the present inputs.</summary>
        public bool OutputValid { get; set; }

        /// <summary>The fractions at each temperature.</summary>
        public EquilibriumHydrogenDataTable EquilibriumHydrogenDataTable { get; }

        /// <summary>
        /// Fills the table with the fractions at Points temperatures from MinTemperature to
        /// MaxTemperature.
        /// </summary>
        public void Run()
        {
            OutputValid = false;
            EquilibriumHydrogenDataTable.Clear();
            if (!CurveLimits.IsPointCountValid(Points, 2, 2000))
            {
                controller.Messages.Enqueue(new Message.Error(CurveLimits.PointCountError(2, "Number of points", 2000), "Equilibrium Hydrogen"));
                return;
            }

            using (DllOperation.Enter())
            {
                for (int point = 0; point < Points; point++)
                {
                    double temperature = minTemperature + (maxTemperature - minTemperature) * point / (Points - 1);
                    if (!Dll.Wrapper.EquilibriumHydrogenFractions(temperature, out double ortho, out double para, controller.Messages))
                    {
                        EquilibriumHydrogenDataTable.Clear();
                        return;
                    }
                    EquilibriumHydrogenDataTable.Add(new EquilibriumHydrogenData(controller.UserUnits, temperature, ortho, para));
                }
            }
            OutputValid = true;
        }
    }

    /// <summary>
    /// The fractions at each temperature; its text is tab-separated, with a header line.
    /// </summary>
    public class EquilibriumHydrogenDataTable : NativeObservableCollection<EquilibriumHydrogenData>
    {
        private readonly UnitSet units;

        internal EquilibriumHydrogenDataTable(UnitSet units)
        {
            this.units = units;
        }

        public override string ToString() => string.Join(Environment.NewLine,
            new[] { "T / " + units.TemperatureUnit.ShortName + "\tOrtho fraction\tPara fraction" }.Concat(this.Select(row =>
                Validation.FormatDouble(row.Temperature) + "\t" + Validation.FormatDouble(row.OrthoFraction) + "\t" + Validation.FormatDouble(row.ParaFraction))));
    }

    /// <summary>
    /// The ortho and para fractions at one temperature.
    /// </summary>
    public class EquilibriumHydrogenData
    {
        private readonly UnitSet units;
        private readonly double temperature;

        internal EquilibriumHydrogenData(UnitSet units, double temperature, double orthoFraction, double paraFraction)
        {
            this.units = units;
            this.temperature = temperature;
            OrthoFraction = orthoFraction;
            ParaFraction = paraFraction;
        }

        /// <summary>Temperature, in the user's unit.</summary>
        public double Temperature => Unit.Convert(temperature, Unit.Kelvin, units.TemperatureUnit);

        /// <summary>Mole fraction of ortho-hydrogen.</summary>
        public double OrthoFraction { get; }

        /// <summary>Mole fraction of para-hydrogen.</summary>
        public double ParaFraction { get; }
    }
}
