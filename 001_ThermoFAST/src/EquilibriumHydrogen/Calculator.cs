/*
 * The equilibrium hydrogen calculator behind the Ortho-Para Hydrogen window: the ortho and para
 * fractions of hydrogen at equilibrium at a number of temperatures spread evenly over a range. Run
 * works on the calling thread and fills the table the window's grid and graph read; a point count
 * out of range, or a failure of the DLL, leaves an error message and the output invalid.
 */
using System;
using System.Linq;

namespace ThermoFAST.EquilibriumHydrogen
{
    /// <summary>
    /// Calculates the equilibrium ortho and para fractions of hydrogen over a temperature range.
    /// </summary>
    public class Calculator
    {
        private readonly TFCalculator controller;

        public Calculator(TFCalculator controller)
        {
            this.controller = controller;
        }

        /// <summary>Lowest temperature, K.</summary>
        public double MinTemperature { get; set; } = 10;

        /// <summary>Highest temperature, K.</summary>
        public double MaxTemperature { get; set; } = 300;

        /// <summary>Number of temperatures, 2 to 2000.</summary>
        public int Points { get; set; } = 50;

        /// <summary>True while the table holds results of the present inputs.</summary>
        public bool OutputValid { get; set; }

        /// <summary>The fractions at each temperature.</summary>
        public EquilibriumHydrogenDataTable EquilibriumHydrogenDataTable { get; } = new EquilibriumHydrogenDataTable();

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
                    double temperature = MinTemperature + (MaxTemperature - MinTemperature) * point / (Points - 1);
                    if (!Dll.Wrapper.EquilibriumHydrogenFractions(temperature, out double ortho, out double para, controller.Messages))
                    {
                        EquilibriumHydrogenDataTable.Clear();
                        return;
                    }
                    EquilibriumHydrogenDataTable.Add(new EquilibriumHydrogenData(temperature, ortho, para));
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
        public override string ToString() => string.Join(Environment.NewLine,
            new[] { "T / K\tOrtho fraction\tPara fraction" }.Concat(this.Select(row =>
                Validation.FormatDouble(row.Temperature) + "\t" + Validation.FormatDouble(row.OrthoFraction) + "\t" + Validation.FormatDouble(row.ParaFraction))));
    }

    /// <summary>
    /// The ortho and para fractions at one temperature.
    /// </summary>
    public class EquilibriumHydrogenData
    {
        internal EquilibriumHydrogenData(double temperature, double orthoFraction, double paraFraction)
        {
            Temperature = temperature;
            OrthoFraction = orthoFraction;
            ParaFraction = paraFraction;
        }

        /// <summary>Temperature, K.</summary>
        public double Temperature { get; }

        public double OrthoFraction { get; }

        public double ParaFraction { get; }
    }
}
