/*
 * A physical unit: its quantity class, its names, and how a value in it converts to and from the
 * standard unit of its class (SI, with kelvin for temperature). Holds the units the program offers
 * and the lists its unit choosers show.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.Physical
{
    /// <summary>
    /// A unit of one quantity class. Units are compared by reference: each unit exists once, as a
    /// static member of this class.
    /// </summary>
    public class Unit
    {
        /// <summary>Units of the standard unit per unit of this one, e.g. 1e-6 for megapascals.</summary>
        private readonly double factor;

        /// <summary>The standard value at which this unit reads zero, e.g. 273.15 K for degrees Celsius.</summary>
        private readonly double offset;

        /// <summary>The quantity class of the unit.</summary>
        public UnitType Type { get; }

        /// <summary>The symbol shown in grids and headers, e.g. "MPa".</summary>
        public string ShortName { get; }

        /// <summary>The name in words, e.g. "megapascals".</summary>
        public string LongName { get; }

        private Unit(UnitType type, string shortName, string longName, double factor = 1, double offset = 0)
        {
            Type = type;
            ShortName = shortName;
            LongName = longName;
            this.factor = factor;
            this.offset = offset;
        }

        /// <summary>Returns the symbol, so labels read "Pressure / MPa".</summary>
        public override string ToString() => ShortName;

        /// <summary>
        /// Converts a value between two units of the same quantity class through the standard unit:
        /// 25 °C gives 298.15 K and 77 °F. Units of different classes cannot be converted.
        /// </summary>
        public static double Convert(double value, Unit from, Unit to)
        {
            if (from == null || to == null)
                throw new ArgumentNullException(from == null ? nameof(from) : nameof(to));
            if (from.Type != to.Type)
                throw new ArgumentException($"Cannot convert {from.LongName} ({from.Type}) to {to.LongName} ({to.Type}).");
            return (value / from.factor + from.offset - to.offset) * to.factor;
        }

        /// <summary>
        /// Converts compositions between mass and molar fractions with the components' molar masses
        /// and normalises the result. Fractions of the same basis are returned as a copy, unchanged.
        /// </summary>
        public static double[] ConvertComposition(double[] values, double[] molarMasses, UnitType from, UnitType to)
        {
            if (values.Length != molarMasses.Length)
                throw new ArgumentException("The compositions and molar masses differ in length.");
            if (!IsComposition(from) || !IsComposition(to))
                throw new ArgumentException($"Cannot convert compositions from {from} to {to}.");
            double[] converted = (double[])values.Clone();
            if (from == to)
                return converted;
            for (int i = 0; i < converted.Length; i++)
                converted[i] = from == UnitType.MolarComposition ? converted[i] * molarMasses[i] : converted[i] / molarMasses[i];
            double sum = converted.Sum();
            return converted.Select(value => value / sum).ToArray();
        }

        private static bool IsComposition(UnitType type) => type == UnitType.MassComposition || type == UnitType.MolarComposition;

        // Pressure (standard: pascals). Gauge units read zero at one standard atmosphere.
        public static readonly Unit Pascals = new(UnitType.Pressure, "Pa", "pascals");
        public static readonly Unit Kilopascals = new(UnitType.Pressure, "kPa", "kilopascals", 1e-3);
        public static readonly Unit Megapascals = new(UnitType.Pressure, "MPa", "megapascals", 1e-6);
        public static readonly Unit Bars = new(UnitType.Pressure, "bar", "bars", 1e-5);
        public static readonly Unit Atmospheres = new(UnitType.Pressure, "atm", "atmospheres", 1 / 101325d);
        public static readonly Unit PoundsPerSquareInch = new(UnitType.Pressure, "psia", "pounds per square inch", 1 / 6894.757293168361);
        public static readonly Unit KilopascalsGauge = new(UnitType.Pressure, "kPag", "kilopascals gauge", 1e-3, 101325);
        public static readonly Unit BarsGauge = new(UnitType.Pressure, "barg", "bars gauge", 1e-5, 101325);
        public static readonly Unit PoundsPerSquareInchGauge = new(UnitType.Pressure, "psig", "pounds per square inch gauge", 1 / 6894.757293168361, 101325);

        // Temperature (standard: kelvin).
        public static readonly Unit Kelvin = new(UnitType.Temperature, "K", "kelvin");
        public static readonly Unit DegreesCelsius = new(UnitType.Temperature, "°C", "degrees Celsius", 1, 273.15);
        public static readonly Unit DegreesFahrenheit = new(UnitType.Temperature, "°F", "degrees Fahrenheit", 1.8, 273.15 - 32 / 1.8);
        public static readonly Unit DegreesRankine = new(UnitType.Temperature, "°R", "degrees Rankine", 1.8);

        // Density (standard: mol m⁻³ and kg m⁻³).
        public static readonly Unit MolesPerLitre = new(UnitType.MolarDensity, "mol L⁻¹", "moles per litre", 1e-3);
        public static readonly Unit KilomolesPerCubicMetre = new(UnitType.MolarDensity, "kmol m⁻³", "kilomoles per cubic metre", 1e-3);
        public static readonly Unit PoundMolesPerCubicFoot = new(UnitType.MolarDensity, "lbmol ft⁻³", "pound-moles per cubic foot", 0.028316846592 / 453.59237);
        public static readonly Unit KilogramsPerCubicMetre = new(UnitType.MassDensity, "kg m⁻³", "kilograms per cubic metre");
        public static readonly Unit PoundsPerCubicFoot = new(UnitType.MassDensity, "lb ft⁻³", "pounds per cubic foot", 0.028316846592 / 0.45359237);

        // Composition (standard: fractions).
        public static readonly Unit MolesPerMole = new(UnitType.MolarComposition, "mol mol⁻¹", "moles per mole");
        public static readonly Unit PoundMolesPerPoundMole = new(UnitType.MolarComposition, "lbmol lbmol⁻¹", "pound-moles per pound-mole");
        public static readonly Unit MolePercent = new(UnitType.MolarComposition, "mol%", "mole percent", 100);
        public static readonly Unit KilogramsPerKilogram = new(UnitType.MassComposition, "kg kg⁻¹", "kilograms per kilogram");
        public static readonly Unit PoundsPerPound = new(UnitType.MassComposition, "lb lb⁻¹", "pounds per pound");
        public static readonly Unit MassPercent = new(UnitType.MassComposition, "wt%", "mass percent", 100);

        // Heat capacity (standard: J mol⁻¹ K⁻¹ and J kg⁻¹ K⁻¹); 1 BTU lb⁻¹ °F⁻¹ is 4186.8 J kg⁻¹ K⁻¹.
        public static readonly Unit JoulesPerMolePerKelvin = new(UnitType.MolarHeatCapacity, "J mol⁻¹ K⁻¹", "joules per mole per kelvin");
        public static readonly Unit BritishThermalUnitsPerPoundMolePerDegreeFahrenheit = new(UnitType.MolarHeatCapacity, "BTU lbmol⁻¹ °F⁻¹", "British thermal units per pound-mole per degree Fahrenheit", 1 / 4.1868);
        public static readonly Unit KilojoulesPerKilogramPerKelvin = new(UnitType.SpecificHeatCapacity, "kJ kg⁻¹ K⁻¹", "kilojoules per kilogram per kelvin", 1e-3);
        public static readonly Unit BritishThermalUnitsPerPoundPerDegreeFahrenheit = new(UnitType.SpecificHeatCapacity, "BTU lb⁻¹ °F⁻¹", "British thermal units per pound per degree Fahrenheit", 1 / 4186.8);

        // Enthalpy (standard: J mol⁻¹ and J kg⁻¹); 1 BTU lb⁻¹ is 2326 J kg⁻¹.
        public static readonly Unit JoulesPerMole = new(UnitType.MolarEnergy, "J mol⁻¹", "joules per mole");
        public static readonly Unit BritishThermalUnitsPerPoundMole = new(UnitType.MolarEnergy, "BTU lbmol⁻¹", "British thermal units per pound-mole", 1 / 2.326);
        public static readonly Unit KilojoulesPerKilogram = new(UnitType.SpecificEnergy, "kJ kg⁻¹", "kilojoules per kilogram", 1e-3);
        public static readonly Unit BritishThermalUnitsPerPound = new(UnitType.SpecificEnergy, "BTU lb⁻¹", "British thermal units per pound", 1 / 2326d);

        // Diffusivity (standard: m² s⁻¹).
        public static readonly Unit SquareMetresPerSecond = new(UnitType.Diffusivity, "m² s⁻¹", "square metres per second");
        public static readonly Unit SquareCentimetresPerSecond = new(UnitType.Diffusivity, "cm² s⁻¹", "square centimetres per second", 1e4);
        public static readonly Unit SquareFeetPerHour = new(UnitType.Diffusivity, "ft² h⁻¹", "square feet per hour", 3600 / 0.09290304);

        // Aqueous electrolyte units, per kilogram of water.
        public static readonly Unit MolesPerKilogramWater = new(UnitType.AqueousMolality, "mol kg⁻¹", "moles per kilogram of water");
        public static readonly Unit JoulesPerKilogramWater = new(UnitType.AqueousSpecificEnergy, "J kg⁻¹", "joules per kilogram of water");

        /// <summary>Every pressure unit a saved dataset may name.</summary>
        public static IEnumerable<Unit> PressureUnits { get; } = new[] { Pascals, Kilopascals, Megapascals, Bars, Atmospheres, PoundsPerSquareInch, KilopascalsGauge, BarsGauge, PoundsPerSquareInchGauge };

        /// <summary>Every temperature unit a saved dataset may name.</summary>
        public static IEnumerable<Unit> TemperatureUnits { get; } = new[] { Kelvin, DegreesCelsius, DegreesFahrenheit, DegreesRankine };

        // The choices of the unit combo boxes, one list per quantity of a UnitSet.
        public static IEnumerable<Unit> CustomPressureUnits { get; } = new[] { Megapascals, Kilopascals, KilopascalsGauge, Bars, BarsGauge, Atmospheres, PoundsPerSquareInch, PoundsPerSquareInchGauge };
        public static IEnumerable<Unit> CustomTemperatureUnits { get; } = new[] { Kelvin, DegreesCelsius, DegreesFahrenheit };
        public static IEnumerable<Unit> CustomDensityUnits { get; } = new[] { MolesPerLitre, KilomolesPerCubicMetre, KilogramsPerCubicMetre, PoundMolesPerCubicFoot, PoundsPerCubicFoot };
        public static IEnumerable<Unit> CustomCompositionUnits { get; } = new[] { MolesPerMole, PoundMolesPerPoundMole, KilogramsPerKilogram, PoundsPerPound };
        public static IEnumerable<Unit> CustomHeatCapacityUnits { get; } = new[] { JoulesPerMolePerKelvin, KilojoulesPerKilogramPerKelvin, BritishThermalUnitsPerPoundMolePerDegreeFahrenheit, BritishThermalUnitsPerPoundPerDegreeFahrenheit };
        public static IEnumerable<Unit> CustomEnthalpyUnits { get; } = new[] { JoulesPerMole, KilojoulesPerKilogram, BritishThermalUnitsPerPoundMole, BritishThermalUnitsPerPound };
        public static IEnumerable<Unit> CustomPercentCompositionUnits { get; } = new[] { MolePercent, MassPercent };
        public static IEnumerable<Unit> CustomDiffusivityUnits { get; } = new[] { SquareMetresPerSecond, SquareCentimetresPerSecond, SquareFeetPerHour };
    }
}
