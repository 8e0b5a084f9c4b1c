using System;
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
            TFCalculator.ConfigureUserDataDirectory(directory);
        }

        public void Dispose()
        {
            if (Directory.Exists(directory))
                Directory.Delete(directory, true);
        }

        [Fact]
        public void VapourPressureComparisonGivesModelValuesAndResiduals()
        {
            var controller = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var type = (ExperimentalDatasetType)System.Enum.Parse(typeof(ExperimentalDatasetType), "VaporPressure");
            var items = ExperimentalDataCatalogue.Default.Find(new DatasetQuery { Type = type, ReferenceKey = "IAPWS1997" })
                .Select((summary, index) => new CatalogueDatasetItem(summary, index)).ToList();
            ExperimentalCatalogueView.BuildTable(items, out var rows);

            // As the window's Add Predicted Values runs it: one comparison object, one DLL scope.
            var calculation = new ExperimentalModelComparison(controller);
            ModelComparison[] predictions;
            using (DllOperation.Enter(CancellationToken.None))
                predictions = rows.Select(row => calculation.Catalogue(row.Item.Dataset, row.RawRow)).ToArray();
            var modelNames = predictions.SelectMany(p => p.Cells.Keys).Distinct().ToArray();
            for (int i = 0; i < rows.Count; i++)
                rows[i].Show(predictions[i], modelNames);

            Assert.Equal(new[] { "pressure / MPa" }, modelNames);
            Assert.Equal(3, rows.Count);
            double previous = 0;
            foreach (var row in rows)
            {
                Assert.Equal("Bubble pressure at the measured temperature and liquid composition.", row.ModelNote);
                double model = row.ModelCells[0].Value.Value, measured = row.RawRow["pressure"].Value;
                Assert.InRange(model / measured, 0.5, 2);
                Assert.True(model > previous);
                Assert.Equal(model - measured, row.ModelCells[0].Residual.Value, 12);
                previous = model;
            }
        }

        [Fact]
        public void HydrateDataAreListedAndReadInUserUnits()
        {
            var viewer = new TFCalculator(null, null);
            viewer.UserUnits.TemperatureUnit = Unit.DegreesCelsius;
            viewer.UserUnits.PressureUnit = Unit.Bars;

            Assert.Equal((4, 7), HydrateDataCatalogue.GetSimpleCounts());
            Assert.Equal(new[] { "Methane", "Ethane", "Propane", "Carbon Dioxide" }, HydrateDataCatalogue.GetSimpleComponentNames());
            var records = HydrateDataCatalogue.GetSimple(BuiltinComponent.FromName("Ethane"), viewer.UserUnits);
            Assert.Equal(new[] { (-0.05, 5.3), (14.65, 33.9) },
                records.Select(row => (Math.Round(row.Temperature, 2), Math.Round(row.Pressure, 2))));

            // The table rows label a source without a catalogue entry "Details" when it has a reference.
            var row = new HydrateTableRow(records[0]);
            Assert.Equal("Details", row.SourceLabel);
            Assert.Contains("Clathrate Hydrates of Natural Gases", HydrateDataCatalogue.DataSourceReference(row.DataSource));
            Assert.Null(HydrateDataCatalogue.DataSourceReference("unknown"));
        }
    }
}
