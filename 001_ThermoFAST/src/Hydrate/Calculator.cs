/*
 * The HYDRATES tab's calculator. It loads the user mixture into the calculation DLL with the water
 * activity of the brine (1 for pure water) and finds where hydrates melt: TMeltGivenP gives the
 * temperature at the pressure, PMeltGivenT the pressure at the temperature, both in the user's
 * units, which a change of units converts. At that point it tabulates each phase's composition,
 * the properties of each phase (the columns typed by phase, so hydrate and ice columns can be
 * picked) and of each hydrate phase.
 * IsValid checks the inputs and queues a message for each fault; Run queues the DLL's messages
 * when it fails and leaves OutputValid false.
 */
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using ThermoFAST.Dll;
using ThermoFAST.Enum;
using ThermoFAST.Message;
using ThermoFAST.Physical;

namespace ThermoFAST.Hydrate
{
    /// <summary>
    /// A table of phase properties whose value columns each belong to a phase of a known type.
    /// </summary>
    public class PhasePropertiesTable : Flash.OutputTable<Flash.PhasePropertyRow>
    {
        public PhasePropertiesTable() : base(row => row.NameWithUnit, row => row.Values)
        {
        }

        /// <summary>
        /// The Enum.PhaseType value of the phase of each column, indexed like ColumnNames (0 for
        /// the name column).
        /// </summary>
        public int[] ColumnPhaseTypeIds { get; set; } = new int[0];
    }

    /// <summary>
    /// The properties of one hydrate phase; each property is a column of the grid.
    /// </summary>
    public class HydratePropertiesRow
    {
        public string Phase { get; set; }
        public string Structure { get; set; }
        public double SmallCageOccupancy { get; set; }
        public double LargeCageOccupancy { get; set; }
        public double HydrationNumber { get; set; }
    }

    /// <summary>
    /// A table of the structure, cage occupancies and hydration number of each hydrate phase.
    /// </summary>
    public class HydratePropertiesTable : Flash.OutputTable<HydratePropertiesRow>
    {
        /// <summary>Makes an empty table whose rows show the phase and structure, then the occupancies and hydration number.</summary>
        public HydratePropertiesTable() : base(row => row.Phase + "\t" + row.Structure,
            row => new[] { row.SmallCageOccupancy, row.LargeCageOccupancy, row.HydrationNumber })
        {
        }

        /// <summary>Fills the table from the hydrate phases of the DLL's last calculation, whose phase names are given in order.</summary>
        internal void FillHydrates(string[] names) =>
            Fill(new[] { "Phase", "Structure", "Small Cage Occupancy", "Large Cage Occupancy", "Hydration Number" },
                Enumerable.Range(1, names.Length).Where(k => names[k - 1] == "Hydrate").Select(k => new HydratePropertiesRow
                {
                    Phase = names[k - 1],
                    Structure = Wrapper.GetHydrateProperty(1, k) == 1 ? "sI" : "sII",
                    SmallCageOccupancy = Wrapper.GetHydrateProperty(2, k),
                    LargeCageOccupancy = Wrapper.GetHydrateProperty(3, k),
                    HydrationNumber = Wrapper.GetHydrateProperty(4, k)
                }));
    }

    /// <summary>
    /// Hydrate melting point of the user mixture and its phases there.
    /// </summary>
    public class Calculator : INotifyPropertyChanged
    {
        private readonly TFCalculator calculator;
        private CalculationType calculationType = CalculationType.TMeltGivenP;
        private double pressure = double.NaN, temperature = double.NaN, waterActivity = 1;
        private bool outputValid;
        private Unit pressureUnit, temperatureUnit;

        public event PropertyChangedEventHandler PropertyChanged;

        public Calculator(TFCalculator calculator)
        {
            this.calculator = calculator;
            var units = calculator.UserUnits;
            (pressureUnit, temperatureUnit) = (units.PressureUnit, units.TemperatureUnit);
            units.PropertyChanged += (sender, e) =>
            {
                // The pressure and temperature, given or found, are converted into the new units.
                Pressure = Unit.Convert(Pressure, pressureUnit, units.PressureUnit);
                Temperature = Unit.Convert(Temperature, temperatureUnit, units.TemperatureUnit);
                (pressureUnit, temperatureUnit) = (units.PressureUnit, units.TemperatureUnit);
            };
        }

        public CalculationType CalculationType { get => calculationType; set => Set(ref calculationType, value); }

        /// <summary>Pressure, in the user's pressure unit: given by TMeltGivenP, found otherwise.</summary>
        public double Pressure { get => pressure; set => Set(ref pressure, value); }

        /// <summary>Temperature, in the user's temperature unit: found by TMeltGivenP, given otherwise.</summary>
        public double Temperature { get => temperature; set => Set(ref temperature, value); }

        /// <summary>Activity of the water (1 for pure water, less in a brine).</summary>
        public double WaterActivity { get => waterActivity; set => Set(ref waterActivity, value); }

        /// <summary>Whether the last run gave results that still hold.</summary>
        public bool OutputValid { get => outputValid; internal set => Set(ref outputValid, value); }

        /// <summary>Whether the last run found a hydrate phase.</summary>
        public bool HaveHydrates => HydratePropertiesOutput.Items.Count > 0;

        /// <summary>Fractions of each component: in the feed, then in each phase.</summary>
        public Flash.OutputTable<Flash.CompositionRow> PhaseCompositionOutput { get; } =
            new Flash.OutputTable<Flash.CompositionRow>(row => row.ComponentName, row => row.Fractions);

        /// <summary>Structure, cage occupancies and hydration number of each hydrate phase.</summary>
        public HydratePropertiesTable HydratePropertiesOutput { get; } = new HydratePropertiesTable();

        /// <summary>Density and molar mass of each phase.</summary>
        public PhasePropertiesTable PhasePropertiesOutput { get; } = new PhasePropertiesTable();

        /// <summary>
        /// Whether the inputs allow a run; queues a message for each fault found.
        /// </summary>
        public bool IsValid
        {
            get
            {
                var units = calculator.UserUnits;
                var items = calculator.UserMixture.Items;
                bool valid = true;
                if (!items.Any(c => c.FluidComponent.IsWater && c.Weight > 0))
                    valid = Fault("Hydrates form from water: the mixture needs water with an amount.");
                if (!items.Any(c => c.FluidComponent.IsHydrateFormer && c.Weight > 0))
                    valid = Fault("The mixture needs a hydrate former (e.g. methane, ethane, propane, carbon dioxide) with an amount.");
                if (!(WaterActivity > 0 && WaterActivity <= 1))
                    valid = Fault("The water activity must be above 0 and at most 1 (1 for pure water).");
                if (CalculationType == CalculationType.TMeltGivenP ? !(Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals) > 0)
                        : !(Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin) > 0))
                    valid = Fault(CalculationType == CalculationType.TMeltGivenP ? "The pressure must be a number above zero (absolute)."
                        : "The temperature must be a number above absolute zero.");
                return valid;
            }
        }

        /// <summary>
        /// Finds the hydrate melting point of the current type and tabulates the phases there;
        /// OutputValid tells whether it succeeded.
        /// </summary>
        public void Run()
        {
            Clear();
            var units = calculator.UserUnits;
            var messages = calculator.Messages;
            using var operation = DllOperation.Enter();
            if (!calculator.TrySetDllUserFeed() || !Wrapper.SetWaterActivity(WaterActivity, messages)) return;
            if (CalculationType == CalculationType.TMeltGivenP)
            {
                if (!Wrapper.FindHydrateFormationTemperature(Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals),
                        out double lower, out double upper, out _, messages)) return;
                Temperature = Unit.Convert((lower + upper) / 2, Unit.Kelvin, units.TemperatureUnit);
            }
            else
            {
                if (!Wrapper.FindHydrateFormationPressure(Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin), out double p, messages)) return;
                Pressure = Unit.Convert(p, Unit.Megapascals, units.PressureUnit);
            }
            FillTables();
            OutputValid = true;
        }

        /// <summary>
        /// Forgets the results.
        /// </summary>
        public void Clear()
        {
            OutputValid = false;
            PhaseCompositionOutput.Clear();
            HydratePropertiesOutput.Clear();
            PhasePropertiesOutput.Clear();
        }

        /// <summary>
        /// Reads the phases of the DLL's last calculation into the three tables.
        /// </summary>
        private void FillTables()
        {
            var items = calculator.UserMixture.Items;
            var unit = calculator.UserUnits.CompositionUnit;
            bool mass = unit.Type == UnitType.MassComposition;
            int count = calculator.UserMixture.DllComponentCount, phases = Wrapper.GetPhaseCount();
            var names = Enumerable.Range(1, phases).Select(k => Wrapper.GetPhaseString(1, k)).ToArray();
            var molar = Enumerable.Range(1, phases).Select(k => Wrapper.GetPhaseVector(1, count, k)).ToArray();
            var fractions = mass ? Enumerable.Range(1, phases).Select(k => Wrapper.GetPhaseVector(2, count, k)).ToArray() : molar;
            // The amounts are held on the basis of the user's composition unit.
            var feed = items.Select(c => c.Weight / calculator.UserMixture.TotalWeight).ToArray();
            var standard = mass ? Unit.KilogramsPerKilogram : Unit.MolesPerMole;
            PhaseCompositionOutput.Fill(new[] { "Component", "Total" }.Concat(names).ToArray(), items.Select((c, i) =>
                new Flash.CompositionRow
                {
                    ComponentName = c.Alias,
                    Fractions = new[] { feed[i] }.Concat(fractions.Select(x => x[c.DllIndex - 1])).Select(x => Unit.Convert(x, standard, unit)).ToArray()
                }));

            HydratePropertiesOutput.FillHydrates(names);

            PhasePropertiesOutput.Fill(new[] { "Property" }.Concat(names).ToArray(), new[]
            {
                new Flash.PhasePropertyRow { NameWithUnit = "Density / kg m⁻³", Values = Enumerable.Range(1, phases).Select(k => Wrapper.GetHydrateProperty(5, k)).ToArray() },
                new Flash.PhasePropertyRow { NameWithUnit = "Molar Mass / g mol⁻¹", Values = molar.Select(x => items.Sum(c => x[c.DllIndex - 1] * c.MolarMass)).ToArray() }
            });
            PhasePropertiesOutput.ColumnPhaseTypeIds = new[] { 0 }.Concat(names.Select(name => (int)(name == "Vapour" ? PhaseType.Vapour
                : name == "Liquid" ? PhaseType.Liquid : PhaseType.HydrateAndIce))).ToArray();
        }

        private bool Fault(string text)
        {
            calculator.Messages.Enqueue(new InvalidPhysicalQuantity(text));
            return false;
        }

        private void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            field = value;
            DllOperation.Notify(() => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name)));
        }
    }
}
