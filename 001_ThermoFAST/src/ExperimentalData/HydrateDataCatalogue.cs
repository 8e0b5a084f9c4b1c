/*
 * Hydrate-equilibrium literature data: temperatures and pressures at which water, hydrate and gas
 * coexist, for simple hydrates of one guest and binary hydrates of two guests, read once from the
 * legacy_hydrate table of the experimental-data catalogue, with the reference texts of their
 * sources (legacy_references of kind 'hydrate'). Rows are stored in K, MPa and guest mole
 * fractions, and are handed out in the units of the caller's unit set.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;

namespace ThermoFAST.ExperimentalData
{
    /// <summary>One hydrate equilibrium measurement, in the units it was asked for.</summary>
    public class HydrateData
    {
        /// <summary>Key of the source, whose reference text DataSourceReference gives.</summary>
        public string DataSource { get; }
        public double Temperature { get; }
        public double Pressure { get; }
        /// <summary>Fraction of the first guest in the guests (NaN for a simple hydrate).</summary>
        public double Composition1 { get; }
        /// <summary>Fraction of the second guest in the guests (NaN for a simple hydrate).</summary>
        public double Composition2 { get; }

        public HydrateData(string dataSource, double temperature, double pressure, double composition1, double composition2)
        {
            DataSource = dataSource;
            Temperature = temperature;
            Pressure = pressure;
            Composition1 = composition1;
            Composition2 = composition2;
        }
    }

    /// <summary>The hydrate equilibrium data shipped in the experimental-data catalogue.</summary>
    public static class HydrateDataCatalogue
    {
        /// <summary>A stored row: guests (Guest2 null for a simple hydrate), source, K, MPa, mole fractions.</summary>
        private sealed class Record
        {
            public string Guest1, Guest2, Source;
            public double Temperature, Pressure, X1, X2;
        }

        private static readonly Lazy<Record[]> records = new Lazy<Record[]>(() =>
            ExperimentalDataCatalogue.Default.Database.Query("SELECT * FROM legacy_hydrate ORDER BY ordinal")
                .Select(row => new Record
                {
                    Guest1 = (string)row["comp1"],
                    Guest2 = (string)row["comp2"],
                    Source = (string)row["src"],
                    Temperature = Convert.ToDouble(row["temperature_k"] ?? double.NaN),
                    Pressure = Convert.ToDouble(row["pressure_mpa"] ?? double.NaN),
                    X1 = Convert.ToDouble(row["x1"] ?? double.NaN),
                    X2 = Convert.ToDouble(row["x2"] ?? double.NaN)
                }).ToArray());

        private static readonly Lazy<Dictionary<string, string>> references = new Lazy<Dictionary<string, string>>(() =>
            ExperimentalDataCatalogue.Default.Database.Query("SELECT key, reference FROM legacy_references WHERE kind='hydrate'")
                .ToDictionary(row => (string)row["key"], row => (string)row["reference"]));

        private static IEnumerable<Record> Simple => records.Value.Where(row => row.Guest2 == null);
        private static IEnumerable<Record> Binary => records.Value.Where(row => row.Guest2 != null);

        /// <summary>
        /// Simple-hydrate datasets (one per guest and source) and their measurements.
        /// </summary>
        public static (int datasets, int rows) GetSimpleCounts() =>
            (Simple.Select(row => (row.Guest1, row.Source)).Distinct().Count(), Simple.Count());

        /// <summary>
        /// Binary-hydrate datasets (one per guest pair, in either order, and source) and their
        /// measurements.
        /// </summary>
        public static (int datasets, int rows) GetBinaryCounts() =>
            (Binary.Select(row => string.CompareOrdinal(row.Guest1, row.Guest2) < 0
                ? (row.Guest1, row.Guest2, row.Source) : (row.Guest2, row.Guest1, row.Source)).Distinct().Count(),
             Binary.Count());

        /// <summary>The guests that have simple-hydrate data.</summary>
        public static IEnumerable<string> GetSimpleComponentNames() => Simple.Select(row => row.Guest1).Distinct();

        /// <summary>The guest pairs that have binary-hydrate data, as stored.</summary>
        public static IEnumerable<(string, string)> GetBinaryComponentPairs() =>
            Binary.Select(row => (row.Guest1, row.Guest2)).Distinct();

        /// <summary>The simple-hydrate data of a guest, in the units of the unit set.</summary>
        public static IReadOnlyList<HydrateData> GetSimple(BuiltinComponent component, UnitSet units) =>
            Simple.Where(row => row.Guest1 == component.Name)
                .Select(row => Data(row, double.NaN, double.NaN, units)).ToList();

        /// <summary>
        /// The binary-hydrate data of a guest pair, stored in either order, with the fractions of
        /// component1 and component2 in the unit set's composition unit.
        /// </summary>
        public static IReadOnlyList<HydrateData> GetBinary(BuiltinComponent component1, BuiltinComponent component2, UnitSet units)
        {
            var basis = units.CompositionUnit.Type;
            var molarMasses = new[] { component1.MolarMass, component2.MolarMass };
            return Binary.Where(row => (row.Guest1, row.Guest2) == (component1.Name, component2.Name) ||
                    (row.Guest2, row.Guest1) == (component1.Name, component2.Name))
                .Select(row =>
                {
                    bool stored = row.Guest1 == component1.Name;
                    double[] x = Unit.ConvertComposition(stored ? new[] { row.X1, row.X2 } : new[] { row.X2, row.X1 },
                        molarMasses, UnitType.MolarComposition, basis);
                    Unit fraction = basis == UnitType.MassComposition ? Unit.KilogramsPerKilogram : Unit.MolesPerMole;
                    return Data(row, Unit.Convert(x[0], fraction, units.CompositionUnit),
                        Unit.Convert(x[1], fraction, units.CompositionUnit), units);
                }).ToList();
        }

        /// <summary>The reference text of a source, or null if it has none.</summary>
        public static string DataSourceReference(string key) =>
            key != null && references.Value.TryGetValue(key, out var reference) ? reference : null;

        private static HydrateData Data(Record row, double composition1, double composition2, UnitSet units) =>
            new HydrateData(row.Source, Unit.Convert(row.Temperature, Unit.Kelvin, units.TemperatureUnit),
                Unit.Convert(row.Pressure, Unit.Megapascals, units.PressureUnit), composition1, composition2);
    }
}
