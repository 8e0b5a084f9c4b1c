/*
 * The diffusion calculator of a controller. It holds the state point in the user's units, checks
 * it, loads the controller's own mixture into the calculation DLL (which keeps one feed for the
 * whole process, so each run sets it again), flashes it at that point and reads, for each fluid
 * phase, the Maxwell–Stefan diffusivities, the thermodynamic factor matrix and the Fick diffusion
 * coefficients (SI), in feed order with the last component the reference. The tables are filled
 * from those results in the user's diffusivity unit and filled again when the units change. For
 * a single component the Fick table holds its self-diffusion coefficient.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Physical;

namespace ThermoFAST.Diffusion
{
    /// <summary>
    /// Diffusion coefficients of the controller's mixture at a pressure and temperature.
    /// </summary>
    public class Calculator
    {
        private readonly TFCalculator calculator;
        private List<PhaseResult> phases = new List<PhaseResult>();
        private string[] componentNames = new string[0];

        /// <summary>Makes the calculator of a controller, whose mixture, models, units and messages it uses.</summary>
        public Calculator(TFCalculator calculator)
        {
            this.calculator = calculator;
        }

        /// <summary>Pressure in the user's unit; NaN until given.</summary>
        public double Pressure { get; set; } = double.NaN;

        /// <summary>Temperature in the user's unit; NaN until given.</summary>
        public double Temperature { get; set; } = double.NaN;

        /// <summary>Whether the tables hold the results of the inputs shown.</summary>
        public bool OutputValid { get; set; }

        /// <summary>Maxwell–Stefan diffusivity of each pair in each phase.</summary>
        public MSDiffusionCoefficientTable MSDiffusionCoefficientTable { get; } = new MSDiffusionCoefficientTable();

        /// <summary>Fick diffusion coefficients of each phase; the self-diffusion coefficient of a pure component.</summary>
        public FickDiffusionCoefficientTable FickDiffusionCoefficientTable { get; } = new FickDiffusionCoefficientTable();

        /// <summary>Thermodynamic factor matrix of each phase.</summary>
        public ThermodynamicFactorTable ThermodynamicFactorTable { get; } = new ThermodynamicFactorTable();

        /// <summary>
        /// Checks the mixture, the pressure and the temperature; each fault queues a message.
        /// </summary>
        public bool IsValid
        {
            get
            {
                var units = calculator.UserUnits;
                var faults = new List<string>();
                if (calculator.UserMixture.Count == 0 || !(calculator.UserMixture.TotalWeight > 0))
                    faults.Add("Please select at least one component and enter its amount.");
                if (!(Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals) > 0))
                    faults.Add("Please enter a valid pressure.");
                if (!(Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin) > 0))
                    faults.Add("Please enter a valid temperature.");
                foreach (var fault in faults)
                    calculator.Messages.Enqueue(new InvalidPhysicalQuantity(fault));
                return faults.Count == 0;
            }
        }

        /// <summary>
        /// Calculates the diffusion coefficients at Pressure and Temperature and fills the tables;
        /// a failure queues a message and leaves OutputValid false.
        /// </summary>
        public void Run()
        {
            OutputValid = false;
            phases.Clear();
            try
            {
                using (DllOperation.Enter())
                {
                    if (!calculator.TrySetDllUserFeed()) return;
                    var units = calculator.UserUnits;
                    double p = Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals);
                    double t = Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin);
                    if (!Wrapper.Flash(1, p, t, out int count, calculator.Messages)) return;
                    var mixture = calculator.UserMixture;
                    int n = mixture.DllComponentCount;
                    componentNames = new string[n];
                    foreach (var component in mixture.Items)
                        for (int d = 0; d < component.FluidComponent.DllComponentCount; d++)
                            componentNames[component.DllIndex - 1 + d] = component.Alias;
                    phases = Enumerable.Range(1, count).Where(k => !Wrapper.GetPhaseFlag(3, k)).Select(k => new PhaseResult
                    {
                        Name = Wrapper.GetPhaseString(1, k),
                        MaxwellStefan = Wrapper.GetPhaseDiffusionMatrix(1, n, k),
                        ThermodynamicFactor = n > 1 ? Wrapper.GetPhaseDiffusionMatrix(2, n - 1, k) : new double[0, 0],
                        Fick = Wrapper.GetPhaseDiffusionMatrix(3, Math.Max(n - 1, 1), k)
                    }).ToList();
                }
                FillTables(calculator.UserUnits);
                OutputValid = phases.Count > 0;
            }
            catch (ArgumentException exception)
            {
                calculator.Messages.Enqueue(new LibraryError(exception.Message));
            }
        }

        /// <summary>Fills the tables again in the diffusivity unit of units.</summary>
        public void UpdateUnits(UnitSet units)
        {
            FillTables(units);
        }

        private void FillTables(UnitSet units)
        {
            double ToUser(double value) => Unit.Convert(value, Unit.SquareMetresPerSecond, units.DiffusivityUnit);
            int n = componentNames.Length, m = Math.Max(n - 1, 1);
            MSDiffusionCoefficientTable.Fill(MSDiffusionCoefficientTable.ColumnNames,
                from phase in phases
                from i in Enumerable.Range(0, n)
                from j in Enumerable.Range(i + 1, n - i - 1)
                select new MSDiffusionCoefficientRow
                {
                    PhaseName = phase.Name,
                    ComponentName1 = componentNames[i],
                    ComponentName2 = componentNames[j],
                    Dij = ToUser(phase.MaxwellStefan[i, j])
                });

            var fickColumns = n == 1 ? new[] { "D(self)" } : Enumerable.Range(1, m).Select(k => "D(i," + k + ")");
            FickDiffusionCoefficientTable.Fill(new[] { "Phase", "Component" }.Concat(fickColumns).ToArray(),
                from phase in phases
                from i in Enumerable.Range(0, m)
                select FickRow(phase, i, m, ToUser));

            ThermodynamicFactorTable.Fill(new[] { "Phase", "Component" }.Concat(Enumerable.Range(1, n - 1).Select(k => "Γ(i," + k + ")")).ToArray(),
                from phase in phases
                from i in Enumerable.Range(0, n - 1)
                select new ThermodynamicFactorRow
                {
                    PhaseName = phase.Name,
                    ComponentName = componentNames[i],
                    Values = Enumerable.Range(0, n - 1).Select(k => phase.ThermodynamicFactor[i, k]).ToArray()
                });
        }

        private FickDiffusionCoefficientRow FickRow(PhaseResult phase, int i, int m, Func<double, double> toUser)
        {
            var row = new FickDiffusionCoefficientRow(phase.Name, componentNames[i], m);
            for (int k = 0; k < m; k++)
                row.Values[k] = toUser(phase.Fick[i, k]);
            return row;
        }

        /// <summary>One fluid phase of the last run, diffusivities in m²/s.</summary>
        private sealed class PhaseResult
        {
            public string Name;
            public double[,] MaxwellStefan, ThermodynamicFactor, Fick;
        }
    }
}
