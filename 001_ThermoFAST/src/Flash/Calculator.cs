/*
 * The FLASH tab's calculator. It holds the inputs in the user's units, checks them, loads the
 * user mixture into the calculation DLL, runs the flash of the chosen type there and reads back
 * each phase: amount, composition, fugacities, density, enthalpy, entropy and internal energy
 * (per mole, in SI), and of a hydrate phase its structure, cage occupancies and hydration number.
 * The pressure or temperature a type finds is written back to its input. The output tables are
 * filled from those results in the user's units and filled again when the units change, which
 * also convert the pressure and temperature. With "use legacy code" set, the PT flash runs
 * through the original algorithms of the Visual Basic library instead, which give the phase
 * amounts and compositions.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using ThermoFAST.Dll;
using ThermoFAST.Message;
using ThermoFAST.Physical;

namespace ThermoFAST.Flash
{
    /// <summary>
    /// Runs the flash calculations of the FLASH tab on the user mixture.
    /// </summary>
    public class Calculator : INotifyPropertyChanged
    {
        private const int DensityId = 5, EntropyId = 9, EnthalpyId = 10, InternalEnergyId = 11, AmountId = 12, CompositionId = 1, FugacityId = 3;

        // Molar SI unit, mass unit, and whether the value is per volume (density) rather than per amount.
        private static readonly (Unit Molar, Unit Mass, bool PerVolume) DensityUnits = (Unit.MolesPerLitre, Unit.KilogramsPerCubicMetre, true);
        private static readonly (Unit Molar, Unit Mass, bool PerVolume) EnergyUnits = (Unit.JoulesPerMole, Unit.KilojoulesPerKilogram, false);
        private static readonly (Unit Molar, Unit Mass, bool PerVolume) EntropyUnits = (Unit.JoulesPerMolePerKelvin, Unit.KilojoulesPerKilogramPerKelvin, false);

        private readonly TFCalculator calculator;
        private CalculationType calculationType = CalculationType.FlashPT;
        private double pressure = double.NaN, temperature = double.NaN, enthalpy = double.NaN, entropy = double.NaN,
            internalEnergy = double.NaN, quality = double.NaN, density = double.NaN;
        private List<PhaseResult> phases = new List<PhaseResult>();
        private string[] componentNames = new string[0];
        private double[] feed = new double[0], molarMasses = new double[0];
        private double resultPressure;
        private Unit pressureUnit, temperatureUnit;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>Makes the calculator of a controller, whose mixture, models, units and messages it uses.</summary>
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
                if (OutputValid) FillTables();
            };
        }

        /// <summary>The kind of flash.</summary>
        public CalculationType CalculationType { get => calculationType; set => Set(ref calculationType, value); }

        /// <summary>Pressure in the user's unit: given, or found by the run.</summary>
        public double Pressure { get => pressure; set => Set(ref pressure, value); }

        /// <summary>Temperature in the user's unit: given, or found by the run.</summary>
        public double Temperature { get => temperature; set => Set(ref temperature, value); }

        /// <summary>Enthalpy of the PH flash, in the user's enthalpy unit.</summary>
        public double Enthalpy { get => enthalpy; set => Set(ref enthalpy, value); }

        /// <summary>Entropy of the PS flash, in the user's heat capacity unit.</summary>
        public double Entropy { get => entropy; set => Set(ref entropy, value); }

        /// <summary>Internal energy of the UD flash, in the user's enthalpy unit.</summary>
        public double InternalEnergy { get => internalEnergy; set => Set(ref internalEnergy, value); }

        /// <summary>Vapour fraction of the PQ and TQ flashes, on the basis of the user's composition unit.</summary>
        public double Quality { get => quality; set => Set(ref quality, value); }

        /// <summary>Density of the TD and UD flashes, in the user's density unit.</summary>
        public double Density { get => density; set => Set(ref density, value); }

        /// <summary>Whether the last run gave results that the tables hold.</summary>
        public bool OutputValid { get; private set; }

        /// <summary>Whether the last run found a hydrate phase, whose properties HydratePropertiesOutput holds.</summary>
        public bool HaveHydratePhase => HydratePropertiesOutput.Items.Count > 0;

        /// <summary>Each phase and its share of the feed, as mole and mass fractions.</summary>
        public OutputTable<PhaseAmountRow> PhaseAmountsOutput { get; } =
            new OutputTable<PhaseAmountRow>(row => row.Phase, row => new[] { row.MoleFraction, row.MassFraction });

        /// <summary>Component fractions in the feed and each phase, in the user's composition unit.</summary>
        public OutputTable<CompositionRow> PhaseCompositionOutput { get; } =
            new OutputTable<CompositionRow>(row => row.ComponentName, row => row.Fractions);

        /// <summary>Component fugacities in the user's pressure unit and the fugacity coefficient in each phase.</summary>
        public OutputTable<FugacityRow> FugacityOutput { get; } =
            new OutputTable<FugacityRow>(row => row.ComponentName, row => new[] { row.Fugacity }.Concat(row.FugacityCoefficients));

        /// <summary>Density, molar mass, enthalpy, entropy and internal energy of each phase, in the user's units.</summary>
        public OutputTable<PhasePropertyRow> PhasePropertiesOutput { get; } =
            new OutputTable<PhasePropertyRow>(row => row.NameWithUnit, row => row.Values);

        /// <summary>Structure, cage occupancies and hydration number of a hydrate phase, when the flash finds one.</summary>
        public Hydrate.HydratePropertiesTable HydratePropertiesOutput { get; } = new Hydrate.HydratePropertiesTable();

        /// <summary>
        /// Checks the mixture and the inputs the calculation type takes; each fault queues a
        /// message.
        /// </summary>
        public bool IsValid
        {
            get
            {
                var type = CalculationType;
                var units = calculator.UserUnits;
                var faults = new List<string>();
                if (calculator.UserMixture.Count == 0 || !(calculator.UserMixture.TotalWeight > 0))
                    faults.Add("Please select at least one component and enter its amount.");
                if (type.PressureGiven && !(Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals) > 0))
                    faults.Add("Please enter a valid pressure.");
                if (type.TemperatureGiven && !(Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin) > 0))
                    faults.Add("Please enter a valid temperature.");
                if ((type == CalculationType.FlashPQ || type == CalculationType.FlashTQ) && !(QualityFraction >= 0 && QualityFraction <= 1))
                    faults.Add("Please enter a vapour fraction between 0 and 1.");
                if (type == CalculationType.FlashPH && !IsFinite(Enthalpy))
                    faults.Add("Please enter a valid enthalpy.");
                if (type == CalculationType.FlashPS && !IsFinite(Entropy))
                    faults.Add("Please enter a valid entropy.");
                if (type == CalculationType.FlashUD && !IsFinite(InternalEnergy))
                    faults.Add("Please enter a valid internal energy.");
                if ((type == CalculationType.FlashTD || type == CalculationType.FlashUD) && !(Density > 0 && IsFinite(Density)))
                    faults.Add("Please enter a valid density.");
                foreach (var fault in faults)
                    calculator.Messages.Enqueue(new InvalidPhysicalQuantity(fault));
                return faults.Count == 0;
            }
        }

        /// <summary>
        /// Runs the flash of the chosen type and fills the output tables; a failure queues a
        /// message and leaves OutputValid false.
        /// </summary>
        public void Run()
        {
            OutputValid = false;
            ClearTables();
            try
            {
                using (DllOperation.Enter())
                {
                    var mixture = calculator.UserMixture;
                    componentNames = mixture.Items.Select(c => c.Alias).ToArray();
                    molarMasses = mixture.Items.Select(c => c.MolarMass).ToArray();
                    // The amounts are held in the user's composition basis; the feed is in mole fractions.
                    feed = Unit.ConvertComposition(mixture.Items.Select(c => c.Weight / mixture.TotalWeight).ToArray(), molarMasses,
                        calculator.UserUnits.CompositionUnit.Type, UnitType.MolarComposition);
                    bool ran = calculator.UserModels.UseLegacyVB && CalculationType == CalculationType.FlashPT ? RunLegacy() : RunDll();
                    if (!ran) return;
                }
                FillTables();
                OutputValid = true;
            }
            catch (ArgumentException exception)
            {
                calculator.Messages.Enqueue(new LibraryError(exception.Message));
            }
        }

        /// <summary>Empties the inputs and the output.</summary>
        public void Clear()
        {
            Pressure = Temperature = Enthalpy = Entropy = InternalEnergy = Quality = Density = double.NaN;
            Invalidate();
        }

        /// <summary>Marks the output as no longer valid and empties the tables.</summary>
        internal void Invalidate()
        {
            OutputValid = false;
            ClearTables();
        }

        private bool RunDll()
        {
            if (!calculator.TrySetDllUserFeed()) return false;
            var type = CalculationType;
            var units = calculator.UserUnits;
            double feedMolarMass = feed.Select((z, i) => z * molarMasses[i]).Sum();
            double p = type.PressureGiven ? Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals) : double.NaN;
            double t = type.TemperatureGiven ? Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin) : double.NaN;
            double specification = type == CalculationType.FlashPQ || type == CalculationType.FlashTQ ? QualityFraction :
                type == CalculationType.FlashPH ? FromUser(Enthalpy, feedMolarMass, units.EnthalpyUnit, EnergyUnits) :
                type == CalculationType.FlashPS ? FromUser(Entropy, feedMolarMass, units.HeatCapacityUnit, EntropyUnits) :
                type == CalculationType.FlashTD ? FromUser(Density, feedMolarMass, units.DensityUnit, DensityUnits) :
                type == CalculationType.FlashUD ? FromUser(InternalEnergy, feedMolarMass, units.EnthalpyUnit, EnergyUnits) : 0;
            double udDensity = type == CalculationType.FlashUD ? FromUser(Density, feedMolarMass, units.DensityUnit, DensityUnits) : 0;
            int basis = units.CompositionUnit.Type == UnitType.MassComposition ? UnitBasis.Mass.Id : UnitBasis.Molar.Id;
            if (!Wrapper.Flash(type.Id, ref p, ref t, specification, udDensity, basis, out int count, calculator.Messages)) return false;

            var mixture = calculator.UserMixture;
            int n = mixture.DllComponentCount, molar = UnitBasis.Molar.Id;
            phases = Enumerable.Range(1, count).Select(k =>
            {
                var x = Wrapper.GetPhasePropertyVector(CompositionId, n, k, molar);
                var f = Wrapper.GetPhasePropertyVector(FugacityId, n, k, molar);
                return new PhaseResult
                {
                    Name = Wrapper.GetPhaseString(1, k),
                    Amount = Wrapper.GetPhaseProperty(AmountId, k, molar),
                    Composition = mixture.Items.Select(c => x[c.DllIndex - 1]).ToArray(),
                    Fugacity = mixture.Items.Select(c => f[c.DllIndex - 1]).ToArray(),
                    Density = Wrapper.GetPhaseProperty(DensityId, k, molar),
                    Enthalpy = Wrapper.GetPhaseProperty(EnthalpyId, k, molar),
                    Entropy = Wrapper.GetPhaseProperty(EntropyId, k, molar),
                    InternalEnergy = Wrapper.GetPhaseProperty(InternalEnergyId, k, molar)
                };
            }).ToList();
            HydratePropertiesOutput.FillHydrates(phases.Select(phase => phase.Name).ToArray());
            resultPressure = p;
            if (!type.PressureGiven) Pressure = Unit.Convert(p, Unit.Megapascals, units.PressureUnit);
            if (!type.TemperatureGiven) Temperature = Unit.Convert(t, Unit.Kelvin, units.TemperatureUnit);
            return true;
        }

        /// <summary>
        /// The PT flash through the Visual Basic library's original algorithms, on the built-in
        /// names, with Soave-Redlich-Kwong when chosen and Peng-Robinson otherwise.
        /// </summary>
        private bool RunLegacy()
        {
            var units = calculator.UserUnits;
            double p = Unit.Convert(Pressure, units.PressureUnit, Unit.Megapascals);
            double t = Unit.Convert(Temperature, units.TemperatureUnit, Unit.Kelvin);
            var eos = calculator.UserModels.FluidModel == Models.FluidModel.SoaveRedlichKwong
                ? ThermoFAST_Library_VB.EquationsOfState.EOSModelID.Cubic_SoaveRedlichKwong
                : ThermoFAST_Library_VB.EquationsOfState.EOSModelID.Cubic_PengRobinson;
            var mixture = calculator.UserMixture;
            double[,,] result;
            try
            {
                result = ThermoFAST_Library_VB.UserAPI.PTFlash(mixture.Items.Select(c => c.Name).ToArray(), feed, p, t, (int)eos,
                    !mixture.Items.Any(c => c.CanFormSolid));
            }
            catch (Exception exception) when (!(exception is OutOfMemoryException))
            {
                calculator.Messages.Enqueue(new LibraryError("The legacy flash failed: " + exception.Message));
                return false;
            }
            string[] names = { "Vapour", "Liquid", "Liquid 2", "Solid", "Unwaxed Liquid" };
            phases = Enumerable.Range(0, result.GetLength(1)).Where(k => result[0, k, 1] > 0).Select(k => new PhaseResult
            {
                Name = names[k],
                Amount = result[0, k, 1],
                Composition = Enumerable.Range(0, feed.Length).Select(i => result[0, k, i + 2]).ToArray()
            }).ToList();
            if (phases.Count > 0) return true;
            calculator.Messages.Enqueue(new LibraryError("The legacy flash found no phases."));
            return false;
        }

        /// <summary>Fills the output tables from the results in the user's current units.</summary>
        private void FillTables()
        {
            var units = calculator.UserUnits;
            var names = phases.Select(phase => phase.Name).ToArray();
            var phaseMolarMass = phases.Select(phase => phase.Composition.Select((x, i) => x * molarMasses[i]).Sum()).ToArray();
            double mass = phases.Select((phase, k) => phase.Amount * phaseMolarMass[k]).Sum();
            PhaseAmountsOutput.Fill(new[] { "Phase", "Mole Fraction", "Mass Fraction" }, phases.Select((phase, k) => new PhaseAmountRow
            {
                Phase = phase.Name,
                MoleFraction = phase.Amount,
                MassFraction = phase.Amount * phaseMolarMass[k] / mass
            }));

            var composition = units.CompositionUnit;
            var fractions = new[] { feed }.Concat(phases.Select(phase => phase.Composition)).Select(x => Unit.ConvertComposition(x, molarMasses,
                UnitType.MolarComposition, composition.Type).Select(v => Unit.Convert(v, composition.Type == UnitType.MassComposition
                ? Unit.KilogramsPerKilogram : Unit.MolesPerMole, composition)).ToArray()).ToArray();
            PhaseCompositionOutput.Fill(new[] { "Component", "Total" }.Concat(names).ToArray(), componentNames.Select((name, i) => new CompositionRow
            {
                ComponentName = name,
                Fractions = fractions.Select(x => x[i]).ToArray()
            }));

            // The legacy flash gives no fugacities or phase properties: their tables get the headers the grids are built from, and no rows.
            bool legacy = phases.Any(phase => phase.Fugacity == null);
            FugacityOutput.Fill(new[] { "Component", units.FugacityHeader }.Concat(names).ToArray(), componentNames.Where(_ => !legacy).Select((name, i) => new FugacityRow
            {
                ComponentName = name,
                Fugacity = Unit.Convert(phases[0].Fugacity[i], Unit.Megapascals, units.PressureUnit),
                FugacityCoefficients = phases.Select(phase => phase.Fugacity[i] / (phase.Composition[i] * resultPressure)).ToArray()
            }));

            PhasePropertyRow Row(string name, Unit unit, Func<PhaseResult, int, double> value) => new PhasePropertyRow
            {
                NameWithUnit = name + " / " + unit.ShortName,
                Values = phases.Select(value).ToArray()
            };
            PhasePropertiesOutput.Fill(new[] { "Property" }.Concat(names).ToArray(), new[]
            {
                Row("Density", units.DensityUnit, (phase, k) => ToUser(phase.Density, phaseMolarMass[k], units.DensityUnit, DensityUnits)),
                new PhasePropertyRow { NameWithUnit = "Molar mass / g mol⁻¹", Values = phaseMolarMass },
                Row("Enthalpy", units.EnthalpyUnit, (phase, k) => ToUser(phase.Enthalpy, phaseMolarMass[k], units.EnthalpyUnit, EnergyUnits)),
                Row("Entropy", units.HeatCapacityUnit, (phase, k) => ToUser(phase.Entropy, phaseMolarMass[k], units.HeatCapacityUnit, EntropyUnits)),
                Row("Internal energy", units.EnthalpyUnit, (phase, k) => ToUser(phase.InternalEnergy, phaseMolarMass[k], units.EnthalpyUnit, EnergyUnits))
            }.Where(_ => !legacy));
        }

        private void ClearTables()
        {
            PhaseAmountsOutput.Clear();
            PhaseCompositionOutput.Clear();
            FugacityOutput.Clear();
            PhasePropertiesOutput.Clear();
            HydratePropertiesOutput.Clear();
        }

        /// <summary>The vapour fraction as a fraction, from the user's composition unit.</summary>
        private double QualityFraction => Unit.Convert(Quality, calculator.UserUnits.CompositionUnit,
            calculator.UserUnits.CompositionUnit.Type == UnitType.MassComposition ? Unit.KilogramsPerKilogram : Unit.MolesPerMole);

        /// <summary>
        /// A molar SI value in a user unit, per mole or, through the molar mass (g/mol), per mass.
        /// </summary>
        private static double ToUser(double value, double molarMass, Unit unit, (Unit Molar, Unit Mass, bool PerVolume) units) =>
            unit.Type == units.Molar.Type ? Unit.Convert(value, units.Molar, unit)
                : Unit.Convert(units.PerVolume ? value * molarMass : value / molarMass, units.Mass, unit);

        /// <summary>A value in a user unit as a molar SI value, through the molar mass (g/mol) where it is per mass.</summary>
        private static double FromUser(double value, double molarMass, Unit unit, (Unit Molar, Unit Mass, bool PerVolume) units) =>
            unit.Type == units.Molar.Type ? Unit.Convert(value, unit, units.Molar)
                : Unit.Convert(value, unit, units.Mass) * (units.PerVolume ? 1 / molarMass : molarMass);

        private static bool IsFinite(double value) => !double.IsNaN(value) && !double.IsInfinity(value);

        private void Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        /// <summary>One phase of the last run, per mole in SI: mol/dm³, J/mol, J/(mol K), MPa.</summary>
        private sealed class PhaseResult
        {
            public string Name;
            public double Amount;
            public double[] Composition, Fugacity;
            public double Density = double.NaN, Enthalpy = double.NaN, Entropy = double.NaN, InternalEnergy = double.NaN;
        }
    }
}
