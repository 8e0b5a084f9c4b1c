/*
 * Holds one pure-fluid component: its name, its link to a component set, and a large group of
 * physical constants that start as NaN or empty and are filled later. Values can come from the
 * native library through SetAttributes, indexed by the component's position there, or from
 * subclasses through the protected setters and helpers such as SetSolidSolidTransitions. The
 * naming members chain together: Name plus the set's suffix gives UniqueName, and UniqueName is
 * the fallback for DisplayName. PropertyChanged is raised only when DisplayName is assigned.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using ThermoFAST.Dll;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// Abstract base for components; the hydrogen and water flags are false here and are meant to
    /// be overridden by subclasses.
    /// </summary>
    public abstract class Component : INotifyPropertyChanged
    {
        /// <summary>
        /// Null means "no custom name", so DisplayName follows UniqueName whenever the set or its
        /// suffix changes.
        /// </summary>
        private string _displayName;

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Public and settable, so reassigning it changes UniqueName, ComponentSetName and any
        /// DisplayName that falls back to UniqueName, without raising PropertyChanged.
        /// </summary>
        public IComponentSet<Component> ComponentSet { get; set; }
        public virtual string ComponentSetName => ComponentSet?.Name ?? string.Empty;
        public string Name { get; }
        /// <summary>
        /// The suffix separates components with equal names in different sets; for example, Name
        /// "Methane" with suffix "2" gives "Methane 2", while an empty suffix or no set gives just
        /// "Methane".
        /// </summary>
        public string UniqueName
        {
            get
            {
                if (ComponentSet != null && ComponentSet.TypeIndexSuffix != "")
                {
                    return Name + " " + ComponentSet.TypeIndexSuffix;
                }
                return Name;
            }
        }

        public string DisplayName
        {
            get { return _displayName ?? UniqueName; }
            set
            {
                // Assigning a value equal to the current UniqueName clears the override instead of
                // storing it, so the name keeps tracking later suffix changes; the event fires
                // even if nothing changed.
                _displayName = value == UniqueName ? null : value;
                OnPropertyChanged(nameof(DisplayName));
            }
        }

        // Absolute properties
        public bool IsHydrateFormer { get; }
        public virtual bool IsMixedSpinHydrogen => false;
        public virtual bool IsOrthohydrogen => false;
        public virtual bool IsParahydrogen => false;
        /// <summary>
        /// Derived flags: IsPureSpinHydrogen is true for either pure spin form, and IsHydrogen also
        /// covers the mixed form, so an override of one base flag is enough to feed both.
        /// </summary>
        public virtual bool IsPureSpinHydrogen => IsOrthohydrogen || IsParahydrogen;
        public virtual bool IsHydrogen => IsPureSpinHydrogen || IsMixedSpinHydrogen;
        public virtual bool IsWater => false;
        public virtual string ComponentType => "";
        public virtual string TypeIndexSuffix => ComponentSet?.TypeIndexSuffix ?? "";
        /// <summary>
        /// Number of entries this component takes up in the native library; one by default.
        /// </summary>
        public virtual int DllComponentCount => 1;

        // Number of atoms of elements in the chemical formula
        public int? CarbonCount { get; protected set; }
        public int? HydrogenCount { get; protected set; }

        // Other properties
        public string CompositionToolTip
        {
            get
            {
                // Invariant culture keeps "." as the decimal separator on any locale; an unset NaN
                // mass shows as "-", as do blank formula and CAS fields.
                var formattedMolarMass = double.IsNaN(MolarMass)
                    ? "-"
                    : MolarMass.ToString("G", CultureInfo.InvariantCulture) + " g/mol";

                var chemicalFormula = string.IsNullOrWhiteSpace(ChemicalFormula)
                    ? "-"
                    : ChemicalFormula;

                var casRegistryNumber = string.IsNullOrWhiteSpace(CasRegistryNumber)
                    ? "-"
                    : CasRegistryNumber;

                return Name + " (" + ComponentSetName + ")" + Environment.NewLine +
                       "Molar mass: " + formattedMolarMass + Environment.NewLine +
                       "Formula: " + chemicalFormula + Environment.NewLine +
                       "CAS RN: " + casRegistryNumber;
            }
        }
        /// <summary>
        /// Numeric constants default to NaN so "not loaded" can be told apart from a real zero;
        /// callers should test with double.IsNaN rather than compare.
        /// </summary>
        public IReadOnlyList<string> Synonyms { get; protected set; } = Array.Empty<string>();
        public double MolarMass { get; protected set; } = double.NaN;
        public double CriticalTemperature { get; protected set; } = double.NaN;
        public double CriticalPressure { get; protected set; } = double.NaN;
        public double CriticalDensity { get; protected set; } = double.NaN;
        public double AcentricFactor { get; protected set; } = double.NaN;
        public double BoilingPoint { get; protected set; } = double.NaN;
        public double StandardEnthalpyOfVaporization { get; protected set; } = double.NaN;
        public double TriplePointTemperature { get; protected set; } = double.NaN;
        public double TriplePointPressure { get; protected set; } = double.NaN;
        public double MeltingPoint { get; protected set; } = double.NaN;
        public double EnthalpyOfFusion { get; protected set; } = double.NaN;
        public double DeltaCpOfFusion { get; protected set; } = double.NaN;
        public double DeltaVOfFusion { get; protected set; } = double.NaN;
        public double TemperatureSS1 { get; protected set; } = double.NaN;
        public double TemperatureSS2 { get; protected set; } = double.NaN;
        public double TemperatureSS3 { get; protected set; } = double.NaN;
        public double TemperatureSS4 { get; protected set; } = double.NaN;
        public double EnthalpySS1 { get; protected set; } = double.NaN;
        public double EnthalpySS2 { get; protected set; } = double.NaN;
        public double EnthalpySS3 { get; protected set; } = double.NaN;
        public double EnthalpySS4 { get; protected set; } = double.NaN;
        public double DeltaCpSS1 { get; protected set; } = double.NaN;
        public double DeltaCpSS2 { get; protected set; } = double.NaN;
        public double DeltaCpSS3 { get; protected set; } = double.NaN;
        public double DeltaCpSS4 { get; protected set; } = double.NaN;
        public double DeltaVSS1 { get; protected set; } = double.NaN;
        public double DeltaVSS2 { get; protected set; } = double.NaN;
        public double DeltaVSS3 { get; protected set; } = double.NaN;
        public double DeltaVSS4 { get; protected set; } = double.NaN;
        public double PressureSS1 { get; protected set; } = double.NaN;
        public double PressureSS2 { get; protected set; } = double.NaN;
        public double PressureSS3 { get; protected set; } = double.NaN;
        public double PressureSS4 { get; protected set; } = double.NaN;
        public double LennardJonesEpsilonOnKb { get; protected set; } = double.NaN;
        public double LennardJonesSigma { get; protected set; } = double.NaN;
        /// <summary>
        /// Array properties default to the shared empty array instead of null, so callers can
        /// iterate them without a null check.
        /// </summary>
        public double[] AntoineCoefficients { get; protected set; } = Array.Empty<double>();
        public double[] SolidSolidTransitionTemperatures { get; protected set; } = Array.Empty<double>();
        public double[] SolidSolidTransitionEnthalpies { get; protected set; } = Array.Empty<double>();
        /// <summary>
        /// Unlike the numeric constants, these text fields have public setters and default to empty
        /// strings.
        /// </summary>
        public string ChemicalFormula { get; set; } = "";
        public string IupacName { get; set; } = "";
        public string CasRegistryNumber { get; set; } = "";
        public string SmilesFormula { get; set; } = "";
        public string CarbonNumber { get; set; } = "";
        public string HydrogenNumber { get; set; } = "";
        public double[] PolynomialHeatCapacityCoefficients { get; protected set; } = Array.Empty<double>();

        /// <summary>
        /// Only sets identity; every physical property stays at its default until SetAttributes or
        /// a subclass fills it.
        /// </summary>
        public Component(
            IComponentSet<Component> componentSet,
            string name,
            bool isHydrateFormer)
        {
            ComponentSet = componentSet;
            Name = name;
            IsHydrateFormer = isHydrateFormer;
        }

        /// <summary>
        /// Copies scalar constants from the native library for the component at compIdx, passing
        /// the property ids as written. Properties not assigned here keep their defaults unless an
        /// override sets them.
        /// </summary>
        public virtual void SetAttributes(int compIdx)
        {
            CriticalTemperature = Wrapper.GetComponentProperty(1, compIdx);
            CriticalPressure = Wrapper.GetComponentProperty(2, compIdx);
            CriticalDensity = Wrapper.GetComponentProperty(3, compIdx);
            AcentricFactor = Wrapper.GetComponentProperty(4, compIdx);
            MolarMass = Wrapper.GetComponentProperty(5, compIdx);
            TriplePointTemperature = Wrapper.GetComponentProperty(7, compIdx);
            TriplePointPressure = Wrapper.GetComponentProperty(8, compIdx);
            BoilingPoint = Wrapper.GetComponentProperty(9, compIdx);
            MeltingPoint = Wrapper.GetComponentProperty(10, compIdx);
            EnthalpyOfFusion = Wrapper.GetComponentProperty(12, compIdx);
            DeltaCpOfFusion = Wrapper.GetComponentProperty(13, compIdx);
            DeltaVOfFusion = Wrapper.GetComponentProperty(14, compIdx);
            TemperatureSS1 = Wrapper.GetComponentProperty(18, compIdx);
            EnthalpySS1 = Wrapper.GetComponentProperty(19, compIdx);
            TemperatureSS2 = Wrapper.GetComponentProperty(20, compIdx);
            EnthalpySS2 = Wrapper.GetComponentProperty(21, compIdx);
            TemperatureSS3 = Wrapper.GetComponentProperty(22, compIdx);
            EnthalpySS3 = Wrapper.GetComponentProperty(23, compIdx);
            TemperatureSS4 = Wrapper.GetComponentProperty(24, compIdx);
            EnthalpySS4 = Wrapper.GetComponentProperty(25, compIdx);
            LennardJonesEpsilonOnKb = Wrapper.GetComponentProperty(15, compIdx);
            LennardJonesSigma = Wrapper.GetComponentProperty(16, compIdx);
            // Reads a vector property into a new array that replaces the default empty one.
            PolynomialHeatCapacityCoefficients = Wrapper.GetComponentPropertyVector(1, 7, compIdx);
        }

        /// <summary>
        /// Turns a missing optional value into NaN, matching the defaults of the numeric
        /// properties.
        /// </summary>
        protected static double ValueOrNaN(double? value) => value ?? double.NaN;

        /// <summary>
        /// Copies into a new array so later changes to the caller's list do not reach this
        /// component; null or empty input gives the shared empty array.
        /// </summary>
        protected static double[] CloneArray(IReadOnlyList<double> values)
        {
            if (values == null || values.Count == 0)
                return Array.Empty<double>();
            return values.ToArray();
        }

        /// <summary>
        /// Returns NaN when the list is null or too short, so fewer than four transitions leave the
        /// unused slots at NaN.
        /// </summary>
        private static double ExtractValueOrNaN(IReadOnlyList<double> values, int index)
        {
            if (values == null || index >= values.Count)
                return double.NaN;

            var value = values[index];
            if (double.IsNaN(value))
                return double.NaN;

            return value;
        }

        /// <summary>
        /// Keeps the full lists in the array properties and also spreads the first four entries
        /// into the numbered SS1 to SS4 properties; anything past the fourth entry lives only in
        /// the arrays.
        /// </summary>
        protected void SetSolidSolidTransitions(
            IReadOnlyList<double> temperatures,
            IReadOnlyList<double> enthalpies)
        {
            SolidSolidTransitionTemperatures = CloneArray(temperatures);
            SolidSolidTransitionEnthalpies = CloneArray(enthalpies);

            // For example, temperatures {100, 150} set TemperatureSS1 = 100, TemperatureSS2 = 150,
            // and leave TemperatureSS3 and TemperatureSS4 at NaN.
            TemperatureSS1 = ExtractValueOrNaN(temperatures, 0);
            TemperatureSS2 = ExtractValueOrNaN(temperatures, 1);
            TemperatureSS3 = ExtractValueOrNaN(temperatures, 2);
            TemperatureSS4 = ExtractValueOrNaN(temperatures, 3);

            EnthalpySS1 = ExtractValueOrNaN(enthalpies, 0);
            EnthalpySS2 = ExtractValueOrNaN(enthalpies, 1);
            EnthalpySS3 = ExtractValueOrNaN(enthalpies, 2);
            EnthalpySS4 = ExtractValueOrNaN(enthalpies, 3);
        }

        public override string ToString() => Name;

        /// <summary>
        /// The null-conditional call skips raising the event when no handler is subscribed.
        /// </summary>
        protected void OnPropertyChanged(string name)
            => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
    }
}
