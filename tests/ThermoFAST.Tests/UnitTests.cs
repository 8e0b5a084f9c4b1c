/*
 * Tests the Unit conversion API, composition conversion between mass and molar bases, UnitSet save
 * and load, dataset header text, and Validation display formatting. Choices finds the offered-unit
 * lists by reflection on a property named "Custom" + quantity + "Units", so each quantity string
 * in Quantities must match such a property. Tests that change a temp file, static display
 * precision or the current culture undo those changes in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using ThermoFAST.Physical;
using Xunit;

namespace ThermoFAST.Tests
{
    public class UnitTests
    {
        /// <summary>
        /// Each row gives a quantity, a source unit and value, a target unit, and the expected
        /// result to 5 decimals. For example, 25 °C × 9/5 + 32 = 77 °F, and 0.101325 MPa is one
        /// atmosphere, so gauge psi reads 0.
        /// </summary>
        public static IEnumerable<object[]> Quantities() => new[]
        {
            new object[] { "Pressure", Unit.Megapascals, 0.101325, Unit.PoundsPerSquareInchGauge, 0.0 },
            new object[] { "Temperature", Unit.DegreesCelsius, 25.0, Unit.DegreesFahrenheit, 77.0 },
            new object[] { "Density", Unit.KilogramsPerCubicMetre, 1000.0, Unit.PoundsPerCubicFoot, 62.42796 },
            new object[] { "Composition", Unit.KilogramsPerKilogram, 0.25, Unit.MassPercent, 25.0 },
            new object[] { "HeatCapacity", Unit.KilojoulesPerKilogramPerKelvin, 4.1868, Unit.BritishThermalUnitsPerPoundPerDegreeFahrenheit, 1.0 },
            new object[] { "Enthalpy", Unit.JoulesPerMole, 2326.0, Unit.BritishThermalUnitsPerPoundMole, 1000.0 },
            new object[] { "PercentComposition", Unit.MolePercent, 12.5, Unit.MolesPerMole, 0.125 },
            new object[] { "Diffusivity", Unit.SquareCentimetresPerSecond, 1.0, Unit.SquareFeetPerHour, 3.875008 },
        };

        /// <summary>
        /// For example, "Pressure" reads CustomPressureUnits. If a quantity has no such property,
        /// GetProperty returns null and the GetValue call throws NullReferenceException.
        /// </summary>
        private static IEnumerable<Unit> Choices(string quantity) =>
            (IEnumerable<Unit>)typeof(Unit).GetProperty("Custom" + quantity + "Units").GetValue(null);

        [Theory]
        [MemberData(nameof(Quantities))]
        public void EveryPairOfOfferedUnitsConvertsAndRoundTrips(string quantity, Unit from, double value, Unit to, double expected)
        {
            Assert.Equal(expected, Unit.Convert(value, from, to), 5);
            // The inner filter keeps only units of a's Type, because units of different types
            // cannot be converted (as the next test shows). Each round trip must restore the value
            // to 9 decimals.
            foreach (Unit a in Choices(quantity))
                foreach (Unit b in Choices(quantity).Where(unit => unit.Type == a.Type))
                    Assert.Equal(value, Unit.Convert(Unit.Convert(value, a, b), b, a), 9);
        }

        [Fact]
        public void UnitsOfDifferentClassesOrNoUnitCannotBeConverted()
        {
            Assert.Throws<ArgumentException>(() => Unit.Convert(1, Unit.Kelvin, Unit.Megapascals));
            Assert.Throws<ArgumentException>(() => Unit.Convert(1, Unit.MolesPerMole, Unit.KilogramsPerKilogram));
            Assert.Throws<ArgumentNullException>(() => Unit.Convert(1, null, Unit.Kelvin));
            // One standard atmosphere is 14.69595 psi.
            Assert.Equal(14.69595, Quantity.AtmosphericPressure.ConvertTo(Unit.PoundsPerSquareInch), 5);
        }

        [Fact]
        public void CompositionsConvertBetweenMassAndMolarBasesAndNormalise()
        {
            double[] molarMasses = { 18.015, 16.043 };
            // Equal mole fractions give component 0 a mass fraction of 0.5·18.015 / (0.5·18.015 +
            // 0.5·16.043) = 18.015 / 34.058 ≈ 0.529.
            double[] mass = Unit.ConvertComposition(new[] { 0.5, 0.5 }, molarMasses, UnitType.MolarComposition, UnitType.MassComposition);
            Assert.Equal(18.015 / (18.015 + 16.043), mass[0], 12);
            double[] molar = Unit.ConvertComposition(mass, molarMasses, UnitType.MassComposition, UnitType.MolarComposition);
            // Rounding to 12 places absorbs floating-point error from the two conversions.
            Assert.Equal(new[] { 0.5, 0.5 }, molar.Select(x => Math.Round(x, 12)));
            // Converting within the same basis returns the amounts as given, here 2 and 1, not
            // rescaled to sum to one.
            Assert.Equal(new[] { 2.0, 1.0 }, Unit.ConvertComposition(new[] { 2.0, 1.0 }, molarMasses, UnitType.MolarComposition, UnitType.MolarComposition));
            // A fraction array shorter than the molar-mass array is rejected.
            Assert.Throws<ArgumentException>(() => Unit.ConvertComposition(new[] { 1.0 }, molarMasses, UnitType.MolarComposition, UnitType.MassComposition));
        }

        [Fact]
        public void UnitSetWrittenOutReadsBackTheSameAndRejectsUnknownUnits()
        {
            string file = Path.GetTempFileName();
            try
            {
                UnitSet saved = UnitSet.USFieldMassUnits;
                saved.TemperatureUnit = Unit.DegreesCelsius;
                saved.Save(file);
                var loaded = new UnitSet();
                var changed = new List<string>();
                // Records property names so the test can check that Load raises PropertyChanged.
                loaded.PropertyChanged += (sender, e) => changed.Add(e.PropertyName);
                loaded.Load(file);
                // Assert.Same compares references, so Load must resolve each saved name to the
                // shared Unit instance.
                foreach (var property in typeof(UnitSet).GetProperties().Where(p => p.PropertyType == typeof(Unit)))
                    Assert.Same(property.GetValue(saved), property.GetValue(loaded));
                Assert.Contains(nameof(UnitSet.PressureUnit), changed);

                // The first line names a known pressure unit and the second an unknown temperature
                // unit.
                File.WriteAllText(file, "Pressure\tpsia\nTemperature\tdegrees\n");
                Assert.Throws<InvalidDataException>(() => loaded.Load(file));
                // After the failed load, pressure reads psi and temperature still holds the
                // Celsius value from the earlier load.
                Assert.Same(Unit.PoundsPerSquareInch, loaded.PressureUnit);
                Assert.Same(Unit.DegreesCelsius, loaded.TemperatureUnit);
            }
            finally
            {
                // The temp file is removed even when an assertion fails.
                File.Delete(file);
            }
        }

        [Fact]
        public void DatasetHeadersNameUnitsTheDatasetReaderKnows()
        {
            // A saved dataset reloads only if each header reads "label / unit" with a unit of the
            // reader's lists (Unit.TemperatureUnits, Unit.PressureUnits, Unit.CustomCompositionUnits).
            var units = new UnitSet();
            foreach (Unit temperature in Unit.CustomTemperatureUnits)
            {
                units.TemperatureUnit = temperature;
                // The header must be "Temperature / " plus the short name of a unit in the
                // reader's TemperatureUnits list.
                Assert.Contains(Unit.TemperatureUnits, unit => "Temperature / " + unit.ShortName == units.TemperatureHeader);
            }
            foreach (Unit pressure in Unit.CustomPressureUnits)
            {
                units.PressureUnit = pressure;
                Assert.Contains(Unit.PressureUnits, unit => "Pressure / " + unit.ShortName == units.PressureHeader);
            }
            units.CompositionUnit = Unit.KilogramsPerKilogram;
            Assert.Equal("Component 2 Vapour Fraction / kg kg⁻¹", units.VapourComposition2Header);
            // Distinct short names mean the unit text in a header maps back to exactly one
            // composition unit.
            Assert.Equal(Unit.CustomCompositionUnits.Count(), Unit.CustomCompositionUnits.Select(unit => unit.ShortName).Distinct().Count());
        }
    }

    public class ValidationTests
    {
        [Fact]
        public void DisplayPrecisionChangesRaiseTheEventAndTheFormat()
        {
            int raised = 0;
            EventHandler handler = (sender, e) => raised++;
            Validation.DisplayPrecisionChanged += handler;
            CultureInfo culture = CultureInfo.CurrentCulture;
            try
            {
                // The invariant culture fixes "." as the decimal separator, so the expected
                // strings hold on any machine.
                CultureInfo.CurrentCulture = CultureInfo.InvariantCulture;
                Assert.Equal(5, Validation.DisplayPrecision);
                // The default precision of 5 gives five significant digits of π.
                Assert.Equal("3.1416", Validation.FormatDouble(Math.PI));
                Validation.DisplayPrecision = 5;
                // Setting the precision to its current value raises no event.
                Assert.Equal(0, raised);
                Validation.DisplayPrecision = 8;
                Assert.Equal(1, raised);
                // A precision of 8 gives eight significant digits.
                Assert.Equal("3.1415927", Validation.FormatDouble(Math.PI, "-"));
                // NaN is shown as the placeholder text passed in.
                Assert.Equal("-", Validation.FormatDouble(double.NaN, "-"));
            }
            finally
            {
                // Precision and the handler are static, so they are restored for other tests.
                Validation.DisplayPrecision = 5;
                Validation.DisplayPrecisionChanged -= handler;
                CultureInfo.CurrentCulture = culture;
            }
        }
    }
}
