/*
 * Drives the experimental data comparison the way the viewer window does. Catalogue datasets found
 * by type and publication are built into table rows, and ExperimentalModelComparison predicts each
 * row inside one engine scope. Each row then shows the union of model columns, with values and
 * residuals. Hydrate data come from HydrateDataCatalogue, converted into a viewer calculator's
 * units, and a hydrate row is compared after its pressure is converted to MPa.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ThermoFAST.ExperimentalData;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    /// <summary>
    /// The experimental data viewer's model comparison and hydrate data, through the classes its
    /// window calls: catalogue items and table rows, ExperimentalModelComparison on the owner's
    /// calculator, and the hydrate data catalogue in the viewer's units.
    /// </summary>
    [Collection("UserData")]
    public class ExperimentalComparisonTests : IDisposable
    {
        private readonly string directory = Path.Combine(Path.GetTempPath(), "ThermoFAST.Tests." + Guid.NewGuid().ToString("N"));

        public ExperimentalComparisonTests()
        {
            // Each test gets its own empty user data folder; Dispose removes it if it was created.
            TFCalculator.ConfigureUserDataDirectory(directory);
        }

        public void Dispose()
        {
            if (Directory.Exists(directory))
                Directory.Delete(directory, true);
        }

        /// <summary>
        /// Compares the rows of a catalogue type from one publication as the window's Add
        /// Predicted Values does: one comparison object on the owner's calculator, one DLL scope,
        /// then each row shown with the columns of every prediction.
        /// </summary>
        private static List<CatalogueTableRow> Compare(string typeTag, string referenceKey, out string[] modelNames)
        {
            var controller = new TFCalculator(TFCalculator.HostApplication.Desktop);
            // The tag must be an exact ExperimentalDatasetType member name, or Enum.Parse throws.
            var type = (ExperimentalDatasetType)System.Enum.Parse(typeof(ExperimentalDatasetType), typeTag);
            // Each matching dataset summary becomes a catalogue item numbered by its position in
            // the result.
            var items = ExperimentalDataCatalogue.Default.Find(new DatasetQuery { Type = type, ReferenceKey = referenceKey })
                .Select((summary, index) => new CatalogueDatasetItem(summary, index)).ToList();
            // BuildTable turns the items into table rows, each keeping its dataset and the raw
            // measured row that the prediction reads.
            ExperimentalCatalogueView.BuildTable(items, out var rows);
            var calculation = new ExperimentalModelComparison(controller);
            ModelComparison[] predictions;
            // One engine scope covers every prediction, and all rows share one comparison object
            // bound to the owner's calculator.
            using (DllOperation.Enter(CancellationToken.None))
                predictions = rows.Select(row => calculation.Catalogue(row.Item.Dataset, row.RawRow)).ToArray();
            // Column names are the distinct cell keys over all predictions, in first-seen order,
            // so every row is shown with the same columns even when a prediction lacks one.
            modelNames = predictions.SelectMany(p => p.Cells.Keys).Distinct().ToArray();
            for (int i = 0; i < rows.Count; i++)
                rows[i].Show(predictions[i], modelNames);
            return rows;
        }

        [Fact]
        public void VapourPressureComparisonGivesModelValuesAndResiduals()
        {
            var rows = Compare("VaporPressure", "IAPWS1997", out var modelNames);

            Assert.Equal(new[] { "pressure / MPa" }, modelNames);
            Assert.Equal(3, rows.Count);
            double previous = 0;
            foreach (var row in rows)
            {
                Assert.Equal("Bubble pressure at the measured temperature and liquid composition.", row.ModelNote);
                double model = row.ModelCells[0].Value.Value, measured = row.RawRow["pressure"].Value;
                Assert.InRange(model / measured, 0.5, 2);
                Assert.True(model > previous);
                // The residual is the model value minus the measured one, not the reverse.
                Assert.Equal(model - measured, row.ModelCells[0].Residual.Value, 12);
                previous = model;
            }
        }

        [Fact]
        public void DensityComparisonIsInTheDatasetsKilogramsPerCubicMetre()
        {
            var rows = Compare("Density", "Tanaka2001", out var modelNames);

            Assert.Equal(new[] { "density / kg/m³" }, modelNames);
            Assert.All(rows, row => Assert.InRange(row.ModelCells[0].Value.Value / row.RawRow["density"].Value, 0.8, 1.2));
        }

        [Fact]
        public void HydrateQuadruplePointRowsCarryTheCompositionTheComparisonReads()
        {
            var rows = Compare("PhaseEquilibrium", "SloanKoh2008", out var modelNames);

            Assert.Equal(new[] { "temperature / K" }, modelNames);
            Assert.All(rows, row => Assert.Equal(8.0 / 54, row.RawRow["z1"].Value, 6));
            var methane = Assert.Single(rows, row => row.Item.Dataset.Metadata.Components[0] == "Methane");
            Assert.InRange(methane.ModelCells[0].Value.Value, 250, 273.16);
        }

        [Fact]
        public void HydrateDataAreListedAndReadInUserUnits()
        {
            // A calculator built with two nulls serves here only as a holder of the viewer's
            // display units.
            var viewer = new TFCalculator(null, null);
            viewer.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
            viewer.UserUnits.PressureUnit = Unit.Bars;

            Assert.Equal((4, 7), HydrateDataCatalogue.GetSimpleCounts());
            Assert.Equal(new[] { "Methane", "Ethane", "Propane", "Carbon Dioxide" }, HydrateDataCatalogue.GetSimpleComponentNames());
            var records = HydrateDataCatalogue.GetSimple(BuiltinComponent.FromName("Ethane"), viewer.UserUnits);
            // Ethane records come back converted to degrees Celsius and bar; rounding to two
            // decimals lets the test compare exact values.
            Assert.Equal(new[] { (-0.05, 5.3), (14.65, 33.9) },
                records.Select(row => (Math.Round(row.Temperature, 2), Math.Round(row.Pressure, 2))));

            // The table rows label a source without a catalogue entry "Details" when it has a reference.
            var row = new HydrateTableRow(records[0]);
            Assert.Equal("Details", row.SourceLabel);
            Assert.Contains("Clathrate Hydrates of Natural Gases", HydrateDataCatalogue.DataSourceReference(row.DataSource));
            // An unknown source gives null, not an exception.
            Assert.Null(HydrateDataCatalogue.DataSourceReference("unknown"));
        }

        [Fact]
        public void HydrateComparisonGivesTheModelFormationTemperatureInTheDisplayUnit()
        {
            var controller = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var viewer = new TFCalculator(null, null);
            viewer.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
            viewer.UserUnits.PressureUnit = Unit.Bars;
            var row = new HydrateTableRow(HydrateDataCatalogue.GetSimple(BuiltinComponent.FromName("Methane"), viewer.UserUnits).Single());

            // As the window does for a hydrate row: the pressure in MPa, water mole fraction 0.9.
            var calculation = new ExperimentalModelComparison(controller);
            ModelComparison prediction;
            using (DllOperation.Enter(CancellationToken.None))
                prediction = calculation.Hydrate(new[] { "Methane" }, row.Measurement.Composition1, row.Measurement.Composition2, 0.9,
                    Unit.Convert(row.Pressure, viewer.UserUnits.PressureUnit, Unit.Megapascals), row.Temperature, viewer.UserUnits.TemperatureUnit);
            row.Show(prediction, prediction.Cells.Keys.ToArray());

            Assert.Equal("Hydrate formation at the measured pressure.", row.ModelNote);
            Assert.InRange(row.ModelCells[0].Value.Value, -2.0, 2.0);
            // The residual is taken in degrees Celsius: the measured 272.9 K reads −0.25 °C, so
            // the residual is the model value plus 0.25.
            Assert.Equal(row.ModelCells[0].Value.Value - (272.9 - 273.15), row.ModelCells[0].Residual.Value, 9);
        }
    }
}
