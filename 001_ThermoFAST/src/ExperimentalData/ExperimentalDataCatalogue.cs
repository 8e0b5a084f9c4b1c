/*
 * Gives read-only, cached access to processed experimental tables from one of two sources: an
 * ExperimentalDatabase, or JSON resources opened by name. Default builds the database form from a
 * resource embedded in this assembly. In database mode, searches, lookups and outcomes go to the
 * database, and summaries are memoised per row id. In JSON mode, the index is parsed once in the
 * constructor and Find filters it in memory. In both modes, Load reads each table at most once per
 * id and keeps it.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;

namespace ThermoFAST.ExperimentalData
{
    /// <summary>Read-only access to processed experimental tables.</summary>
    public sealed class ExperimentalDataCatalogue
    {
        /// <summary>
        /// Manifest resource names are this prefix plus a suffix. Only the database resource is
        /// opened with it here.
        /// </summary>
        private const string ResourcePrefix = "ThermoFAST.ExperimentalData.Catalogue.";
        /// <summary>
        /// Set only by the database constructor and null in JSON mode. Every public method branches
        /// on it to choose the source.
        /// </summary>
        private readonly ExperimentalDatabase database;
        private readonly Lazy<IReadOnlyList<DatasetSummary>> allDatasets;
        private readonly Lazy<IReadOnlyList<DatasetProcessingOutcome>> allOutcomes;
        /// <summary>
        /// Used only in database mode. Find and Datasets share one DatasetSummary instance per row
        /// id.
        /// </summary>
        private readonly ConcurrentDictionary<long, Lazy<DatasetSummary>> summaries = new ConcurrentDictionary<long, Lazy<DatasetSummary>>();
        /// <summary>
        /// JSON mode only, and null when a database is used.
        /// </summary>
        private readonly Func<string, Stream> openResource;
        private readonly Dictionary<DatasetId, DatasetSummary> byId;
        private readonly Dictionary<DatasetId, DatasetProcessingOutcome> outcomes;
        /// <summary>
        /// Used in both modes. The Lazy values make concurrent Load calls for one id run the read
        /// once. A read that throws keeps its exception cached for that id.
        /// </summary>
        private readonly ConcurrentDictionary<DatasetId, Lazy<ExperimentalDataset>> loaded = new ConcurrentDictionary<DatasetId, Lazy<ExperimentalDataset>>();

        /// <summary>The catalogue embedded in this library assembly.</summary>
        public static ExperimentalDataCatalogue Default
        {
            // The catalogue is built on first access, so the embedded resource is opened only when
            // Default is used.
            get { return embedded.Value; }
        }

        internal ExperimentalDatabase Database { get { return database; } }
        public IReadOnlyList<DatasetSummary> Datasets { get { return allDatasets.Value; } }

        public IReadOnlyList<DatasetProcessingOutcome> ProcessingOutcomes
        {
            get { return allOutcomes.Value; }
        }

        private ExperimentalDataCatalogue(ExperimentalDatabase database)
        {
            this.database = database;
            // FindIds(null) yields every row id. The list is built the first time Datasets is
            // read.
            allDatasets = new Lazy<IReadOnlyList<DatasetSummary>>(() =>
                Array.AsReadOnly(database.FindIds(null).Select(Summary).ToArray()));
            allOutcomes = new Lazy<IReadOnlyList<DatasetProcessingOutcome>>(database.ReadOutcomes);
        }

        private DatasetSummary Summary(long id)
        {
            // Under a race, GetOrAdd may build a spare Lazy, but only the stored one's Value ever
            // runs.
            return summaries.GetOrAdd(id, key => new Lazy<DatasetSummary>(() =>
                database.ReadSummary(key))).Value;
        }

        internal ExperimentalDataCatalogue(Func<string, Stream> openResource)
        {
            this.openResource = openResource ?? throw new ArgumentNullException(nameof(openResource));
            // The index is parsed eagerly, and a missing index resource fails construction through
            // Open.
            using (var stream = Open("index.json")) using (var document = JsonDocument.Parse(stream))
            {
                var root = document.RootElement;
                ExperimentalJson.RequireVersion(root);
                var processingOutcomes = ExperimentalJson.List(root, "processing_outcomes",
                    j => new DatasetProcessingOutcome(ExperimentalJson.String(j, "reference_key"),
                        ExperimentalJson.String(j, "report_file"), j.GetProperty("outcome")));
                // A duplicate outcome id makes ToDictionary throw, so the catalogue is never
                // built.
                outcomes = processingOutcomes.ToDictionary(o => o.Id);
                var datasets = ExperimentalJson.List(root, "datasets", j =>
                {
                    // Each dataset needs an outcome with the same reference key and dataset id, or
                    // the indexer throws KeyNotFoundException and construction aborts.
                    return new DatasetSummary(j, outcomes[new DatasetId(ExperimentalJson.String(j, "reference_key"),
                        ExperimentalJson.String(j, "dataset_id"))]);
                });
                byId = datasets.ToDictionary(d => d.Id);
                // Both lists are already built. Wrapping them in Lazy lets the properties work the
                // same way in both modes.
                allDatasets = new Lazy<IReadOnlyList<DatasetSummary>>(() => datasets);
                allOutcomes = new Lazy<IReadOnlyList<DatasetProcessingOutcome>>(() => processingOutcomes);
            }
        }

        public IReadOnlyList<DatasetSummary> Find(DatasetQuery query = null)
        {
            // The enum is checked before either source is queried, so an undefined ComponentMatch
            // fails in both modes.
            if (query != null && !System.Enum.IsDefined(typeof(ComponentMatch), query.ComponentMatch))
                throw new ArgumentOutOfRangeException(nameof(ComponentMatch));
            if (database != null)
                return query == null ? Datasets : Array.AsReadOnly(database.FindIds(query).Select(Summary).ToArray());
            if (query == null) return Datasets;
            // The set ignores case. For example, {"Water","ETHANOL"} under Exact matches a table
            // with water and ethanol but not one that also has benzene, which only the subset test
            // accepts.
            var components = query.Components == null ? null
                : new HashSet<string>(query.Components, StringComparer.OrdinalIgnoreCase);
            if (components != null && components.Any(string.IsNullOrWhiteSpace))
                throw new ArgumentException("Component names must not be empty.", nameof(query));
            // A null criterion lets every table pass. A reference key matches either the table's
            // own key or its publication key. A phase matches the main phase or any listed phase,
            // and a quantity matches if any range column has it.
            return Array.AsReadOnly(Datasets.Where(d =>
                (!query.Type.HasValue || d.Type == query.Type.Value) &&
                (components == null || (query.ComponentMatch == ComponentMatch.ExactSystem
                    ? components.SetEquals(d.Components)
                    : components.IsSubsetOf(d.Components))) &&
                (query.ReferenceKey == null || d.Id.ReferenceKey == query.ReferenceKey ||
                    d.Publication.Key == query.ReferenceKey) &&
                (query.VerificationStatus == null || d.VerificationStatus == query.VerificationStatus) &&
                (query.ConversionStatus == null || d.Outcome.Status == query.ConversionStatus) &&
                (!query.ReviewRequired.HasValue || d.ReviewRequired == query.ReviewRequired.Value) &&
                (query.PhaseKind == null || d.Phase == query.PhaseKind ||
                    d.Phases.Any(p => p.Kind == query.PhaseKind)) &&
                (query.Boundary == null || d.Boundary == query.Boundary) &&
                (query.Quantity == null || d.Ranges.Any(r => r.Column.Quantity == query.Quantity))).ToArray());
        }

        public ExperimentalDataset Load(DatasetId id)
        {
            if (id == null) throw new ArgumentNullException(nameof(id));
            // The database resolves the id and reads the table, and the result is cached per id.
            if (database != null)
                return loaded.GetOrAdd(id, key => new Lazy<ExperimentalDataset>(
                    () => database.ReadDataset(database.Lookup(key, true)))).Value;
            DatasetSummary summary;
            // An unknown id throws before anything is cached.
            if (!byId.TryGetValue(id, out summary))
                throw new KeyNotFoundException("No processed experimental table: " + id);
            return loaded.GetOrAdd(id, key => new Lazy<ExperimentalDataset>(
                () => ReadDataset(summary))).Value;
        }

        public DatasetProcessingOutcome GetProcessingOutcome(DatasetId id)
        {
            if (id == null) throw new ArgumentNullException(nameof(id));
            // Outcomes are not cached here, so each call reads the database again.
            if (database != null)
                return database.Outcome(database.Lookup(id, false));
            // An unknown id throws KeyNotFoundException from the indexer.
            return outcomes[id];
        }

        private ExperimentalDataset ReadDataset(DatasetSummary summary)
        {
            using (var stream = Open(summary.Resource)) using (var document = JsonDocument.Parse(stream))
            {
                var dataset = new ExperimentalDataset(document.RootElement);
                // The payload must agree with its index entry on id, row count and type. Because
                // this runs inside Load's Lazy, a mismatch stays cached as that id's failure.
                if (!dataset.Id.Equals(summary.Id) || dataset.Rows.Count != summary.RowCount ||
                    dataset.Metadata.Type != summary.Type)
                    throw new FormatException("Experimental payload does not match catalogue: " + summary.Id);
                return dataset;
            }
        }

        private Stream Open(string name)
        {
            // A null stream from the opener becomes an InvalidOperationException that names the
            // resource.
            return openResource(name) ?? throw new InvalidOperationException(
                "The experimental catalogue resource is missing: " + name +
                ". Run python build/run_prebuild.py --nodocs, then rebuild ThermoFAST-Library.");
        }

        private static Stream OpenEmbedded()
        {
            // GetManifestResourceStream returns null when no resource has this name.
            return typeof(ExperimentalDataCatalogue).Assembly.GetManifestResourceStream(
                ResourcePrefix + "sqlite");
        }

        private static readonly Lazy<ExperimentalDataCatalogue> embedded = new Lazy<ExperimentalDataCatalogue>(
            () => new ExperimentalDataCatalogue(new ExperimentalDatabase(OpenEmbedded())));
    }
}
