/*
 * Checks the shared default experimental-data catalogue in four ways: listing every dataset,
 * filtering with DatasetQuery on type, components, quantity and phase kind, loading one dataset's
 * columns, rows, metadata and measurements, and getting an empty result when nothing matches.
 * Every test reads the same static Catalogue. Ids are compared as ordered string arrays, so the
 * expected lists also fix the order in which Find returns datasets, here alphabetical by id.
 */
using System.Linq;
using ThermoFAST.ExperimentalData;
using Xunit;

namespace ThermoFAST.Tests
{
    public class ExperimentalDataCatalogueTests
    {
        /// <summary>
        /// This is a property, so every access reads ExperimentalDataCatalogue.Default again rather
        /// than keeping a copy per test.
        /// </summary>
        private static ExperimentalDataCatalogue Catalogue => ExperimentalDataCatalogue.Default;

        /// <summary>
        /// Turns each summary's Id into its string form, which the expected values show as the two
        /// id parts joined by a slash. This lets Assert.Equal compare ids in order.
        /// </summary>
        private static string[] Keys(System.Collections.Generic.IEnumerable<DatasetSummary> datasets) =>
            datasets.Select(dataset => dataset.Id.ToString()).ToArray();

        [Fact]
        public void ListsItsDatasetsWithCountsPerType()
        {
            // An empty query returns all five datasets. Assert.Equal also checks their order.
            Assert.Equal(new[] { "Guildner1976/TriplePoint", "IAPWS1997/Table35", "SloanKoh2008/Q1-CarbonDioxide",
                "SloanKoh2008/Q1-Methane", "Tanaka2001/Water" }, Keys(Catalogue.Find()));

            // The viewer's overview parses the combo item's tag and counts datasets and rows.
            var vapourPressure = (ExperimentalDatasetType)System.Enum.Parse(typeof(ExperimentalDatasetType), "VaporPressure");
            // Count and summed RowCount are compared as one tuple. Filtering by VaporPressure
            // gives four datasets with six rows in all; Density gives one dataset of five rows.
            var phaseEquilibria = Catalogue.Find(new DatasetQuery { Type = vapourPressure });
            Assert.Equal((4, 6), (phaseEquilibria.Count, phaseEquilibria.Sum(dataset => dataset.RowCount)));
            var densities = Catalogue.Find(new DatasetQuery { Type = ExperimentalDatasetType.Density });
            Assert.Equal((1, 5), (densities.Count, densities.Sum(dataset => dataset.RowCount)));
        }

        [Fact]
        public void SearchByComponentPropertyAndTypeFindsTheRightDatasets()
        {
            // Lower-case "water" finds the same water datasets that "Water" finds in the queries
            // below. ExactSystem drops the two datasets that pair water with another component.
            Assert.Equal(new[] { "Guildner1976/TriplePoint", "IAPWS1997/Table35", "Tanaka2001/Water" },
                Keys(Catalogue.Find(new DatasetQuery { Components = new[] { "water" }, ComponentMatch = ComponentMatch.ExactSystem })));
            Assert.Equal(new[] { "SloanKoh2008/Q1-Methane" },
                Keys(Catalogue.Find(new DatasetQuery { Components = new[] { "Methane", "Water" }, ComponentMatch = ComponentMatch.ContainsAll })));
            // Quantity "density" matches only the density dataset.
            Assert.Equal(new[] { "Tanaka2001/Water" }, Keys(Catalogue.Find(new DatasetQuery { Quantity = "density" })));
            // Type and components combine, so a dataset must pass both filters. PhaseBoundary with
            // water gives the four water datasets other than the density one.
            Assert.Equal(new[] { "Guildner1976/TriplePoint", "IAPWS1997/Table35", "SloanKoh2008/Q1-CarbonDioxide", "SloanKoh2008/Q1-Methane" },
                Keys(Catalogue.Find(new DatasetQuery { Type = ExperimentalDatasetType.PhaseBoundary, Components = new[] { "Water" }, ComponentMatch = ComponentMatch.ContainsAll })));
            // PhaseKind matches datasets that list a solid among their phases, as the triple-point
            // dataset does with solid, liquid and vapor.
            Assert.Equal(new[] { "Guildner1976/TriplePoint", "SloanKoh2008/Q1-CarbonDioxide", "SloanKoh2008/Q1-Methane" },
                Keys(Catalogue.Find(new DatasetQuery { PhaseKind = "solid" })));
        }

        [Fact]
        public void DatasetLoadsWithColumnsRowsAndUncertainty()
        {
            // Load takes a DatasetId built from the same two parts that Keys joins with a slash.
            ExperimentalDataset dataset = Catalogue.Load(new DatasetId("Guildner1976", "TriplePoint"));
            Assert.Equal(new[] { "source_row", "temperature", "pressure", "u_pressure" }, dataset.Columns.Select(column => column.Name));
            Assert.Equal(ExperimentalDatasetType.PhaseEquilibrium, dataset.Metadata.Type);
            Assert.Equal(new[] { "solid", "liquid", "vapor" }, dataset.Metadata.Phases.Select(phase => phase.Kind));
            Assert.Contains("Vapor pressure of water at its triple point", dataset.Publication.Citation);
            ExperimentalMeasurement pressure = dataset.GetMeasurement(1, "pressure");
            Assert.Equal((0.000611657, 1e-8, "MPa"), (pressure.Value.Value, pressure.Uncertainty.Value, pressure.UncertaintyDefinition.Unit));

            ExperimentalDataset density = Catalogue.Load(new DatasetId("Tanaka2001", "Water"));
            Assert.Equal(5, density.Rows.Count);
            Assert.Equal(998.2067, density.GetRow(3)["density"]);
            Assert.Equal("liquid", density.Metadata.Phase);
        }

        [Fact]
        public void SearchThatMatchesNothingGivesAnEmptyList()
        {
            // Methane alone under ExactSystem finds nothing, because methane appears only together
            // with water in the ContainsAll query above.
            Assert.Empty(Catalogue.Find(new DatasetQuery { Components = new[] { "Benzene" }, ComponentMatch = ComponentMatch.ContainsAll }));
            Assert.Empty(Catalogue.Find(new DatasetQuery { Type = ExperimentalDatasetType.SpeedOfSound }));
            Assert.Empty(Catalogue.Find(new DatasetQuery { Components = new[] { "Methane" }, ComponentMatch = ComponentMatch.ExactSystem }));
        }
    }
}
