/*
 * The units values are shown and entered in: one unit per quantity, the headers of saved tables,
 * the four standard sets offered by the Units menu, and the user's set written to and read back
 * from a text file, one "quantity<TAB>unit" line per quantity.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;

namespace ThermoFAST.Physical
{
    /// <summary>
    /// A set of display units, one per quantity. Changing a unit raises PropertyChanged, so the
    /// unit combo boxes of every window follow.
    /// </summary>
    public class UnitSet : INotifyPropertyChanged
    {
        private Unit pressureUnit, temperatureUnit, densityUnit, compositionUnit,
            heatCapacityUnit, enthalpyUnit, percentCompositionUnit, diffusivityUnit;

        /// <summary>SI units of the field: MPa, K, molar bases.</summary>
        public static UnitSet SIFieldUnits => new("SI Field (K, MPa, mol, J)", Unit.Megapascals, Unit.Kelvin, Unit.KilomolesPerCubicMetre, Unit.MolesPerMole,
            Unit.JoulesPerMolePerKelvin, Unit.JoulesPerMole, Unit.MolePercent, Unit.SquareMetresPerSecond);

        /// <summary>SI units of the laboratory: bar, °C, mass bases.</summary>
        public static UnitSet SIAcademicUnits => new("SI Academic (°C, bar, kg, kJ)", Unit.Bars, Unit.DegreesCelsius, Unit.KilogramsPerCubicMetre, Unit.KilogramsPerKilogram,
            Unit.KilojoulesPerKilogramPerKelvin, Unit.KilojoulesPerKilogram, Unit.MassPercent, Unit.SquareCentimetresPerSecond);

        /// <summary>US field units on a molar basis.</summary>
        public static UnitSet USFieldMolarUnits => new("US Field Molar (°F, psia, lbmol, BTU)", Unit.PoundsPerSquareInch, Unit.DegreesFahrenheit, Unit.PoundMolesPerCubicFoot, Unit.PoundMolesPerPoundMole,
            Unit.BritishThermalUnitsPerPoundMolePerDegreeFahrenheit, Unit.BritishThermalUnitsPerPoundMole, Unit.MolePercent, Unit.SquareFeetPerHour);

        /// <summary>US field units on a mass basis.</summary>
        public static UnitSet USFieldMassUnits => new("US Field Mass (°F, psia, lb, BTU)", Unit.PoundsPerSquareInch, Unit.DegreesFahrenheit, Unit.PoundsPerCubicFoot, Unit.PoundsPerPound,
            Unit.BritishThermalUnitsPerPoundPerDegreeFahrenheit, Unit.BritishThermalUnitsPerPound, Unit.MassPercent, Unit.SquareFeetPerHour);

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>The name of the set, shown in the Units menu.</summary>
        public string Name { get; }

        /// <summary>Starts as the SI field units.</summary>
        public UnitSet() : this("Custom", Unit.Megapascals, Unit.Kelvin, Unit.KilomolesPerCubicMetre, Unit.MolesPerMole,
            Unit.JoulesPerMolePerKelvin, Unit.JoulesPerMole, Unit.MolePercent, Unit.SquareMetresPerSecond)
        {
        }

        private UnitSet(string name, Unit pressure, Unit temperature, Unit density, Unit composition,
            Unit heatCapacity, Unit enthalpy, Unit percentComposition, Unit diffusivity)
        {
            Name = name;
            pressureUnit = pressure;
            temperatureUnit = temperature;
            densityUnit = density;
            compositionUnit = composition;
            heatCapacityUnit = heatCapacity;
            enthalpyUnit = enthalpy;
            percentCompositionUnit = percentComposition;
            diffusivityUnit = diffusivity;
        }

        public Unit PressureUnit { get => pressureUnit; set => Set(ref pressureUnit, value, nameof(PressureUnit)); }
        public Unit TemperatureUnit { get => temperatureUnit; set => Set(ref temperatureUnit, value, nameof(TemperatureUnit)); }
        public Unit DensityUnit { get => densityUnit; set => Set(ref densityUnit, value, nameof(DensityUnit)); }
        public Unit CompositionUnit { get => compositionUnit; set => Set(ref compositionUnit, value, nameof(CompositionUnit)); }
        public Unit HeatCapacityUnit { get => heatCapacityUnit; set => Set(ref heatCapacityUnit, value, nameof(HeatCapacityUnit)); }
        public Unit EnthalpyUnit { get => enthalpyUnit; set => Set(ref enthalpyUnit, value, nameof(EnthalpyUnit)); }
        public Unit PercentCompositionUnit { get => percentCompositionUnit; set => Set(ref percentCompositionUnit, value, nameof(PercentCompositionUnit)); }
        public Unit DiffusivityUnit { get => diffusivityUnit; set => Set(ref diffusivityUnit, value, nameof(DiffusivityUnit)); }

        // Column headers of saved and copied tables: each reads "label / unit", which is the form
        // a saved dataset must have to be read back.
        public string TemperatureHeader => Header("Temperature", TemperatureUnit);
        public string PressureHeader => Header("Pressure", PressureUnit);
        public string FugacityHeader => Header("Fugacity", PressureUnit);
        public string Composition1Header => Header("Component 1 Fraction", CompositionUnit);
        public string Composition2Header => Header("Component 2 Fraction", CompositionUnit);
        public string LiquidComposition1Header => Header("Component 1 Liquid Fraction", CompositionUnit);
        public string LiquidComposition2Header => Header("Component 2 Liquid Fraction", CompositionUnit);
        public string VapourComposition1Header => Header("Component 1 Vapour Fraction", CompositionUnit);
        public string VapourComposition2Header => Header("Component 2 Vapour Fraction", CompositionUnit);
        public string OverallComposition1Header => Header("Component 1 Overall Fraction", CompositionUnit);
        public string OverallComposition2Header => Header("Component 2 Overall Fraction", CompositionUnit);

        private static string Header(string label, Unit unit) => label + " / " + unit.ShortName;

        /// <summary>Returns the name of the set.</summary>
        public override string ToString() => Name;

        /// <summary>Takes every unit of another set.</summary>
        public void SetUnits(UnitSet units)
        {
            foreach (var slot in Slots())
                slot.Set(this, slot.Get(units));
        }

        /// <summary>Writes one "quantity<TAB>unit symbol" line per quantity.</summary>
        public void Save(string fileName)
        {
            File.WriteAllLines(fileName, Slots().Select(slot => slot.Name + "\t" + slot.Get(this).ShortName));
        }

        /// <summary>
        /// Reads a file written by Save into this set. A line naming an unknown quantity or a unit
        /// its quantity does not offer throws InvalidDataException and leaves the set unchanged.
        /// </summary>
        public void Load(string fileName)
        {
            var read = new List<(Slot, Unit)>();
            foreach (string line in File.ReadAllLines(fileName).Where(line => line.Trim().Length > 0))
            {
                string[] cells = line.Split('\t');
                Slot slot = Slots().FirstOrDefault(candidate => candidate.Name == cells[0].Trim());
                Unit unit = cells.Length == 2 ? slot?.Choices.FirstOrDefault(choice => choice.ShortName == cells[1].Trim()) : null;
                if (unit == null)
                    throw new InvalidDataException($"Unknown unit in \"{fileName}\": '{line}'.");
                read.Add((slot, unit));
            }
            foreach (var (slot, unit) in read)
                slot.Set(this, unit);
        }

        private void Set(ref Unit field, Unit value, string name)
        {
            if (field == value)
                return;
            field = value;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        /// <summary>One quantity of the set: its name in the file, its choices and its property.</summary>
        private sealed class Slot
        {
            public string Name;
            public IEnumerable<Unit> Choices;
            public System.Func<UnitSet, Unit> Get;
            public System.Action<UnitSet, Unit> Set;
        }

        private static IEnumerable<Slot> Slots() => new[]
        {
            new Slot { Name = "Pressure", Choices = Unit.CustomPressureUnits, Get = s => s.PressureUnit, Set = (s, u) => s.PressureUnit = u },
            new Slot { Name = "Temperature", Choices = Unit.CustomTemperatureUnits, Get = s => s.TemperatureUnit, Set = (s, u) => s.TemperatureUnit = u },
            new Slot { Name = "Density", Choices = Unit.CustomDensityUnits, Get = s => s.DensityUnit, Set = (s, u) => s.DensityUnit = u },
            new Slot { Name = "Composition", Choices = Unit.CustomCompositionUnits, Get = s => s.CompositionUnit, Set = (s, u) => s.CompositionUnit = u },
            new Slot { Name = "HeatCapacity", Choices = Unit.CustomHeatCapacityUnits, Get = s => s.HeatCapacityUnit, Set = (s, u) => s.HeatCapacityUnit = u },
            new Slot { Name = "Enthalpy", Choices = Unit.CustomEnthalpyUnits, Get = s => s.EnthalpyUnit, Set = (s, u) => s.EnthalpyUnit = u },
            new Slot { Name = "PercentComposition", Choices = Unit.CustomPercentCompositionUnits, Get = s => s.PercentCompositionUnit, Set = (s, u) => s.PercentCompositionUnit = u },
            new Slot { Name = "Diffusivity", Choices = Unit.CustomDiffusivityUnits, Get = s => s.DiffusivityUnit, Set = (s, u) => s.DiffusivityUnit = u },
        };
    }
}
