/*
 * The hydrate equilibrium curve calculator behind the Hydrate Equilibrium Curve window: the hydrate
 * formation temperature of the user mixture at a number of pressures spread evenly over a range,
 * with the water activity of the hydrate calculator (a brine's). Its inputs start unset (NaN, 0)
 * and keep what the window last gave them. Run works on a worker thread, reports each pressure
 * done and stops when the token is cancelled; UpdateOutputData publishes the points to the table
 * the window's grid and graph read. Pressures are kept in MPa and temperatures in K, and both are
 * read and written in the user's units.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Physical;

namespace ThermoFAST.HydrateEquilibriumCurve
{
    /// <summary>
    /// Calculates the hydrate formation temperature of the user mixture over a pressure range.
    /// </summary>
    public class Calculator
    {
        private readonly TFCalculator controller;
        private double minPressure = double.NaN, maxPressure = double.NaN;
        private List<HydrateEquilibriumCurveData> points = new List<HydrateEquilibriumCurveData>();

        /// <summary>Makes the calculator of a controller, whose mixture, units and messages it uses.</summary>
        public Calculator(TFCalculator controller)
        {
            this.controller = controller;
            HydrateEquilibriumCurveDataTable = new HydrateEquilibriumCurveDataTable(controller.UserUnits);
            controller.UserMixture.Items.CollectionChanged += (sender, e) => OutputValid = false;
        }

        /// <summary>Lowest pressure, in the user's unit; NaN until set.</summary>
        public double MinPressure
        {
            get => Unit.Convert(minPressure, Unit.Megapascals, controller.UserUnits.PressureUnit);
            set => minPressure = Unit.Convert(value, controller.UserUnits.PressureUnit, Unit.Megapascals);
        }

        /// <summary>Highest pressure, in the user's unit; NaN until set.</summary>
        public double MaxPressure
        {
            get => Unit.Convert(maxPressure, Unit.Megapascals, controller.UserUnits.PressureUnit);
            set => maxPressure = Unit.Convert(value, controller.UserUnits.PressureUnit, Unit.Megapascals);
        }

        /// <summary>Number of pressures, 2 to 2000; 0 until set.</summary>
        public int MinPoints { get; set; }

        /// <summary>True while the table holds results of the present inputs.</summary>
        public bool OutputValid { get; set; }

        /// <summary>True when the last run was stopped by its token.</summary>
        public bool WasCancelled { get; private set; }

        /// <summary>The formation temperature at each pressure.</summary>
        public HydrateEquilibriumCurveDataTable HydrateEquilibriumCurveDataTable { get; }

        /// <summary>
        /// Whether the mixture can form hydrates: it needs water and a hydrate former, each with an
        /// amount. Each fault queues a message.
        /// </summary>
        public bool IsValid
        {
            get
            {
                var items = controller.UserMixture.Items;
                bool valid = true;
                if (!items.Any(c => c.FluidComponent.IsWater && c.Weight > 0))
                    valid = Fault("Hydrates form from water: the mixture needs water with an amount.");
                if (!items.Any(c => c.FluidComponent.IsHydrateFormer && c.Weight > 0))
                    valid = Fault("The mixture needs a hydrate former (e.g. methane, ethane, propane, carbon dioxide) with an amount.");
                return valid;
            }
        }

        /// <summary>Empties the results and marks them invalid.</summary>
        public void ClearOutputs()
        {
            points = new List<HydrateEquilibriumCurveData>();
            OutputValid = false;
            UpdateOutputData();
        }

        /// <summary>
        /// Finds the formation temperature at MinPoints pressures from MinPressure to MaxPressure;
        /// a fault of the inputs or of the DLL queues a message and leaves OutputValid false, and a
        /// cancelled token stops the run with WasCancelled set.
        /// </summary>
        public void Run(CancellationToken token, Action<CalculationProgress> progress)
        {
            OutputValid = false;
            WasCancelled = false;
            points = new List<HydrateEquilibriumCurveData>();
            if (!CurveLimits.IsPointCountValid(MinPoints, 2, 2000))
                Fault(CurveLimits.PointCountError(2, "Number of points", 2000));
            else if (!(minPressure > 0 && minPressure < maxPressure))
                Fault("The minimum pressure must be above zero and below the maximum pressure.");
            else if (IsValid)
            {
                var found = new List<HydrateEquilibriumCurveData>();
                using (DllOperation.Enter())
                {
                    if (!controller.TrySetDllUserFeed() || !Wrapper.SetWaterActivity(controller.HydrateCalculator.WaterActivity, controller.Messages)) return;
                    for (int i = 0; i < MinPoints; i++)
                    {
                        if (token.IsCancellationRequested) { WasCancelled = true; return; }
                        double p = minPressure + (maxPressure - minPressure) * i / (MinPoints - 1);
                        if (!Wrapper.FindHydrateFormationTemperature(p, out double lower, out double upper, out _, controller.Messages)) return;
                        found.Add(new HydrateEquilibriumCurveData(controller.UserUnits, (lower + upper) / 2, p));
                        progress?.Invoke(new CalculationProgress($"Pressure {i + 1} of {MinPoints}", i + 1, MinPoints));
                    }
                }
                points = found;
                OutputValid = true;
            }
        }

        /// <summary>Publishes the points of the last run to the table, or empties it when it gave none.</summary>
        public void UpdateOutputData()
        {
            HydrateEquilibriumCurveDataTable.Items.Clear();
            if (OutputValid)
                foreach (var point in points) HydrateEquilibriumCurveDataTable.Items.Add(point);
        }

        private bool Fault(string text)
        {
            controller.Messages.Enqueue(new InvalidPhysicalQuantity(text));
            return false;
        }
    }

    /// <summary>
    /// The points of the curve; its text is tab-separated, with a header line.
    /// </summary>
    public class HydrateEquilibriumCurveDataTable
    {
        private readonly UnitSet units;

        internal HydrateEquilibriumCurveDataTable(UnitSet units)
        {
            this.units = units;
        }

        /// <summary>The points, refilled in place by UpdateOutputData.</summary>
        public NativeObservableCollection<HydrateEquilibriumCurveData> Items { get; } = new NativeObservableCollection<HydrateEquilibriumCurveData>();

        public override string ToString() => string.Join(Environment.NewLine,
            new[] { "T / " + units.TemperatureUnit.ShortName + "\tp / " + units.PressureUnit.ShortName }.Concat(Items.Select(row =>
                Validation.FormatDouble(row.Temperature) + "\t" + Validation.FormatDouble(row.Pressure))));
    }

    /// <summary>
    /// The hydrate formation temperature at one pressure, in the user's units.
    /// </summary>
    public class HydrateEquilibriumCurveData
    {
        private readonly UnitSet units;
        private readonly double temperature, pressure;

        internal HydrateEquilibriumCurveData(UnitSet units, double temperature, double pressure)
        {
            this.units = units;
            this.temperature = temperature;
            this.pressure = pressure;
        }

        /// <summary>Temperature, in the user's unit.</summary>
        public double Temperature => Unit.Convert(temperature, Unit.Kelvin, units.TemperatureUnit);

        /// <summary>Pressure, in the user's unit.</summary>
        public double Pressure => Unit.Convert(pressure, Unit.Megapascals, units.PressureUnit);
    }
}
