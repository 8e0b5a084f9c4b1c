/*
 * Parses JSON records from an experimental-data library into immutable, read-only model objects.
 * Each type reads its own fields in an internal constructor that takes a JsonElement, so instances
 * come only from parsed JSON, and nested records are built by passing sub-elements down to the
 * constructors of the nested types. Most fields go through the ExperimentalJson helpers. A few
 * fields are read with GetProperty directly, and these are required: a missing key throws
 * KeyNotFoundException. DatasetId is the one type built from plain strings, and it is the equality
 * key that links a processing outcome to its dataset.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;

namespace ThermoFAST.ExperimentalData
{
    /// <summary>
    /// Stable identity of a dataset.
    /// </summary>
    public sealed class DatasetId : IEquatable<DatasetId>
    {
        public string ReferenceKey { get; }
        public string DatasetKey { get; }

        public DatasetId(string referenceKey, string datasetKey)
        {
            // Both keys are checked up front so that a DatasetId never holds a null key, which
            // lets Equals and GetHashCode use the keys without null checks.
            if (string.IsNullOrWhiteSpace(referenceKey))
                throw new ArgumentException("A reference key is required.", nameof(referenceKey));
            if (string.IsNullOrWhiteSpace(datasetKey))
                throw new ArgumentException("A dataset key is required.", nameof(datasetKey));
            ReferenceKey = referenceKey;
            DatasetKey = datasetKey;
        }

        /// <summary>
        /// Two ids are equal only when both keys match exactly under ordinal, case-sensitive string
        /// comparison; a null argument gives false.
        /// </summary>
        public bool Equals(DatasetId other) =>
            other != null && ReferenceKey == other.ReferenceKey && DatasetKey == other.DatasetKey;
        public override bool Equals(object obj) => Equals(obj as DatasetId);
        /// <summary>
        /// Multiplication binds tighter than XOR, so this computes (ReferenceKey hash × 397) XOR
        /// DatasetKey hash, and unchecked lets the product wrap on overflow. Weighting only the
        /// first key keeps swapped pairs such as ("A","B") and ("B","A") from always hashing alike,
        /// and equal ids always hash alike, as Equals requires.
        /// </summary>
        public override int GetHashCode() => unchecked(ReferenceKey.GetHashCode() * 397 ^ DatasetKey.GetHashCode());
        /// <summary>
        /// Joins the keys with a slash for display, so reference "A" and dataset "B" give "A/B";
        /// equality compares the two keys, not this string.
        /// </summary>
        public override string ToString() => ReferenceKey + "/" + DatasetKey;
    }

    /// <summary>Bibliographic metadata of a source publication.</summary>
    public sealed class PublicationReference
    {
        public string Key { get; }
        public string SuppliedKey { get; }
        public string Citation { get; }
        public string SuppliedCitation { get; }
        public string Doi { get; }
        public string Url { get; }
        public string JessId { get; }

        /// <summary>
        /// All seven fields go through ExperimentalJson.String, so none of them is a required key
        /// in this constructor.
        /// </summary>
        internal PublicationReference(JsonElement json)
        {
            Key = ExperimentalJson.String(json, "key");
            SuppliedKey = ExperimentalJson.String(json, "supplied_key");
            Citation = ExperimentalJson.String(json, "citation");
            SuppliedCitation = ExperimentalJson.String(json, "supplied_citation");
            Doi = ExperimentalJson.String(json, "doi");
            Url = ExperimentalJson.String(json, "url");
            JessId = ExperimentalJson.String(json, "jess_id");
        }
    }

    /// <summary>Physical phase whose composition is reported by its columns.</summary>
    public sealed class ExperimentalPhase
    {
        public string Id { get; }
        public string Kind { get; }
        public string Component { get; }
        public string CrystalForm { get; }

        internal ExperimentalPhase(JsonElement json)
        {
            Id = ExperimentalJson.String(json, "id");
            Kind = ExperimentalJson.String(json, "kind");
            Component = ExperimentalJson.String(json, "component");
            CrystalForm = ExperimentalJson.String(json, "crystal_form");
        }
    }

    /// <summary>
    /// Built either from an uncertainty column's own JSON object or from a fixed composition's
    /// "uncertainty" object. In the column case, keys such as "unit", "origin" and "description"
    /// feed both the column and this definition.
    /// </summary>
    public sealed class UncertaintyDefinition
    {
        public string Target { get; }
        public string Kind { get; }
        public string Basis { get; }
        public string Unit { get; }
        public double? CoverageFactor { get; }
        public double? ConfidenceLevel { get; }
        public string Qualifier { get; }
        public string Origin { get; }
        public string Description { get; }

        internal UncertaintyDefinition(JsonElement json)
        {
            Target = ExperimentalJson.String(json, "target");
            Kind = ExperimentalJson.String(json, "kind");
            Basis = ExperimentalJson.String(json, "basis");
            Unit = ExperimentalJson.String(json, "unit");
            // CoverageFactor and ConfidenceLevel are nullable doubles, read through
            // ExperimentalJson.Number.
            CoverageFactor = ExperimentalJson.Number(json, "coverage_factor");
            ConfidenceLevel = ExperimentalJson.Number(json, "confidence_level");
            Qualifier = ExperimentalJson.String(json, "qualifier");
            Origin = ExperimentalJson.String(json, "origin");
            Description = ExperimentalJson.String(json, "description");
        }
    }

    public sealed class ExperimentalColumn
    {
        public string Name { get; }
        public string Role { get; }
        public string Quantity { get; }
        public string Unit { get; }
        public string Phase { get; }
        public string Component { get; }
        public string CompositionRole { get; }
        public IReadOnlyList<string> NormalizationComponents { get; }
        public string Origin { get; }
        public string Description { get; }
        /// <summary>
        /// Both flags use exact ordinal matches against the role and quantity strings, so a
        /// differently cased value sets neither flag.
        /// </summary>
        public bool IsIdentifier => Role == "identifier";
        public bool IsUncertainty => Quantity == "uncertainty";
        public UncertaintyDefinition Uncertainty { get; }

        internal ExperimentalColumn(JsonElement json)
        {
            Name = ExperimentalJson.String(json, "name");
            Role = ExperimentalJson.String(json, "role");
            Quantity = ExperimentalJson.String(json, "quantity");
            Unit = ExperimentalJson.String(json, "unit");
            Phase = ExperimentalJson.String(json, "phase");
            Component = ExperimentalJson.String(json, "component");
            CompositionRole = ExperimentalJson.String(json, "composition_role");
            NormalizationComponents = ExperimentalJson.Strings(json, "normalization_components");
            Origin = ExperimentalJson.String(json, "origin");
            Description = ExperimentalJson.String(json, "description");
            // A definition is attached only to uncertainty columns; on every other column
            // Uncertainty stays null. It is parsed from the same element as the column itself.
            if (IsUncertainty) Uncertainty = new UncertaintyDefinition(json);
        }
    }

    /// <summary>
    /// A rectangular observation. Null source cells remain null.
    /// </summary>
    public sealed class ExperimentalRow
    {
        /// <summary>
        /// Maps a column name to its position in the row's JSON array. The reference is stored as
        /// given, so rows built with the same map share it.
        /// </summary>
        private readonly IReadOnlyDictionary<string, int> indices;

        public int SourceRow { get; }
        public IReadOnlyList<double?> Values { get; }

        /// <summary>
        /// Looks up the column's position and returns the cell there; a null result means the
        /// source cell was null, while a name missing from the map fails at the dictionary lookup.
        /// </summary>
        public double? this[string columnName] => Values[indices[columnName]];

        internal ExperimentalRow(JsonElement json, IReadOnlyDictionary<string, int> indices)
        {
            this.indices = indices;
            // The cells are copied into a list so that the source_row cell can be fetched by
            // position; the element must be a JSON array, or EnumerateArray throws
            // InvalidOperationException.
            var cells = new List<JsonElement>(json.EnumerateArray());
            // The map must contain "source_row", and that cell must hold an integer; a null cell
            // there makes GetInt32 throw InvalidOperationException.
            SourceRow = cells[indices["source_row"]].GetInt32();
            // Every cell is converted, including source_row, so positions in Values match the JSON
            // array one to one. For example, [3, null, 1.5] with source_row at position 0 gives
            // SourceRow 3 and Values {3, null, 1.5}. Any non-null cell that is not a number makes
            // GetDouble throw.
            Values = Array.AsReadOnly<double?>(Array.ConvertAll(cells.ToArray(), c => c.ValueKind == JsonValueKind.Null
                ? (double?)null
                : c.GetDouble()));
        }
    }

    /// <summary>A valued observation together with its declared local uncertainty.</summary>
    public sealed class ExperimentalMeasurement
    {
        public double? Value { get; }
        public ExperimentalColumn Column { get; }
        public double? Uncertainty { get; }
        public UncertaintyDefinition UncertaintyDefinition { get; }

        /// <summary>
        /// Stores the four parts as given, with no checks; any of them may be null.
        /// </summary>
        internal ExperimentalMeasurement(
            double? value,
            ExperimentalColumn column,
            double? uncertainty,
            UncertaintyDefinition definition)
        {
            Value = value;
            Column = column;
            Uncertainty = uncertainty;
            UncertaintyDefinition = definition;
        }
    }

    public sealed class SourceDocument
    {
        public string File { get; }
        public IReadOnlyList<int> Pages { get; }

        internal SourceDocument(JsonElement json)
        {
            File = ExperimentalJson.String(json, "file");
            // Page numbers go through ExperimentalJson.Integers.
            Pages = ExperimentalJson.Integers(json, "pages");
        }
    }

    public sealed class VerificationCheck
    {
        public IReadOnlyList<int> RawRows { get; }
        public IReadOnlyList<string> RawColumns { get; }
        public string Document { get; }
        public int Page { get; }

        internal VerificationCheck(JsonElement json)
        {
            // Row numbers come from the "rows" key and column names from "columns".
            RawRows = ExperimentalJson.Integers(json, "rows");
            RawColumns = ExperimentalJson.Strings(json, "columns");
            Document = ExperimentalJson.String(json, "document");
            // Page is required and must be an integer; if the key is missing, GetProperty throws
            // KeyNotFoundException.
            Page = json.GetProperty("page").GetInt32();
        }
    }

    public sealed class SourceVerification
    {
        public string Status { get; }
        public string ValuesOrigin { get; }
        public IReadOnlyList<SourceDocument> Documents { get; }
        public IReadOnlyList<int> CheckedRawRows { get; }
        public IReadOnlyList<VerificationCheck> Checks { get; }
        public IReadOnlyList<string> Notes { get; }

        internal SourceVerification(JsonElement json)
        {
            Status = ExperimentalJson.String(json, "status");
            ValuesOrigin = ExperimentalJson.String(json, "values_origin");
            // Documents and Checks are each built by passing every element of their list to the
            // nested type's constructor.
            Documents = ExperimentalJson.List(json, "documents", j => new SourceDocument(j));
            CheckedRawRows = ExperimentalJson.Integers(json, "checked_rows");
            Checks = ExperimentalJson.List(json, "checks", j => new VerificationCheck(j));
            Notes = ExperimentalJson.Strings(json, "notes");
        }
    }

    public sealed class SourceReview
    {
        public string Status { get; }
        public bool? Blocking { get; }
        public string CandidateDatasetLabel { get; }
        public string CandidateReferenceLabel { get; }
        public IReadOnlyList<string> Notes { get; }

        internal SourceReview(JsonElement json)
        {
            Status = ExperimentalJson.String(json, "status");
            // A missing "blocking" key gives null. When the key is present it must be JSON true or
            // false; a JSON null or any other kind makes GetBoolean throw
            // InvalidOperationException.
            Blocking = json.TryGetProperty("blocking", out var b) ? b.GetBoolean() : (bool?)null;
            CandidateDatasetLabel = ExperimentalJson.String(json, "candidate_dataset_label");
            CandidateReferenceLabel = ExperimentalJson.String(json, "candidate_reference_label");
            Notes = ExperimentalJson.Strings(json, "notes");
        }
    }

    public sealed class SourceAction
    {
        public string Method { get; }
        public string AiModel { get; }
        public string Against { get; }

        internal SourceAction(JsonElement json)
        {
            Method = ExperimentalJson.String(json, "method");
            AiModel = ExperimentalJson.String(json, "ai_model");
            Against = ExperimentalJson.String(json, "against");
        }
    }

    /// <summary>Exact source anchor returned by the library for a specific dataset.</summary>
    public sealed class DatasetSource
    {
        public string Table { get; }
        public int? Page { get; }
        public int? Run { get; }
        public string DatasetLabel { get; }
        public string ReferenceLabel { get; }
        public string Laboratory { get; }
        public string Method { get; }
        public string ApparatusCode { get; }
        public IReadOnlyList<string> RelatedReferences { get; }
        public SourceVerification Verification { get; }
        public SourceReview Review { get; }
        /// <summary>
        /// Status and ValuesOrigin pass through from Verification and are null when there is no
        /// verification.
        /// </summary>
        public string Status => Verification?.Status;
        public string ValuesOrigin => Verification?.ValuesOrigin;
        /// <summary>
        /// Falls back to an empty array, so callers can enumerate Documents even when there is no
        /// verification.
        /// </summary>
        public IReadOnlyList<SourceDocument> Documents => Verification?.Documents
            ?? (IReadOnlyList<SourceDocument>)Array.Empty<SourceDocument>();
        public SourceAction Capture { get; }
        public IReadOnlyList<SourceAction> Verifications { get; }
        public IReadOnlyList<string> Notes { get; }

        internal DatasetSource(JsonElement json)
        {
            Table = ExperimentalJson.String(json, "table");
            Page = ExperimentalJson.Integer(json, "page");
            Run = ExperimentalJson.Integer(json, "run");
            DatasetLabel = ExperimentalJson.String(json, "dataset_label");
            ReferenceLabel = ExperimentalJson.String(json, "reference_label");
            Laboratory = ExperimentalJson.String(json, "laboratory");
            Method = ExperimentalJson.String(json, "method");
            ApparatusCode = ExperimentalJson.String(json, "apparatus_code");
            RelatedReferences = ExperimentalJson.Strings(json, "related_references");
            // Reads verification either from a nested "verification" object or, when that key is
            // absent but "status" appears at the top level, from this same object read in a flat
            // layout. If both keys are present, the nested object wins; with neither, Verification
            // stays null.
            if (json.TryGetProperty("verification", out var v)) Verification = new SourceVerification(v);
            else if (json.TryGetProperty("status", out _)) Verification = new SourceVerification(json);
            // Review and Capture are created only when their keys exist; otherwise both stay null.
            if (json.TryGetProperty("review", out var r)) Review = new SourceReview(r);
            if (json.TryGetProperty("capture", out var capture)) Capture = new SourceAction(capture);
            // Verifications is built by passing each element of the "verifications" list to the
            // SourceAction constructor.
            Verifications = ExperimentalJson.List(json, "verifications", j => new SourceAction(j));
            Notes = ExperimentalJson.Strings(json, "notes");
        }
    }

    public sealed class SolidPhaseModel
    {
        public string Component { get; }
        public string Model { get; }

        internal SolidPhaseModel(JsonElement json)
        {
            Component = ExperimentalJson.String(json, "component");
            Model = ExperimentalJson.String(json, "model");
        }
    }

    public sealed class FixedCompositionValue
    {
        public double Value { get; }
        public double? Uncertainty { get; }
        public UncertaintyDefinition UncertaintyDefinition { get; }

        internal FixedCompositionValue(JsonElement json)
        {
            // Value is a required number. The "uncertainty" object is also required: if either key
            // is missing, GetProperty throws KeyNotFoundException.
            Value = json.GetProperty("value").GetDouble();
            var uncertainty = json.GetProperty("uncertainty");
            // The numeric uncertainty is the "value" key inside the uncertainty object, and the
            // definition is parsed from that same object.
            Uncertainty = ExperimentalJson.Number(uncertainty, "value");
            UncertaintyDefinition = new UncertaintyDefinition(uncertainty);
        }
    }

    public sealed class FixedComposition
    {
        public string Phase { get; }
        public string Basis { get; }
        public string BalanceComponent { get; }
        public IReadOnlyDictionary<string, FixedCompositionValue> Values { get; }

        internal FixedComposition(JsonElement json)
        {
            Phase = ExperimentalJson.String(json, "phase");
            Basis = ExperimentalJson.String(json, "basis");
            // The JSON key "balance" feeds BalanceComponent.
            BalanceComponent = ExperimentalJson.String(json, "balance");
            // Each property of the required "values" object becomes an entry keyed by its name
            // under ordinal, case-sensitive comparison. A repeated property name makes
            // ToDictionary throw ArgumentException, and the result is wrapped so callers cannot
            // change it.
            Values = new System.Collections.ObjectModel.ReadOnlyDictionary<string, FixedCompositionValue>(
                json.GetProperty("values").EnumerateObject().ToDictionary(
                    p => p.Name,
                    p => new FixedCompositionValue(p.Value),
                    StringComparer.Ordinal));
        }
    }

    public sealed class ProcessingIssue
    {
        public string Code { get; }
        public string Message { get; }
        public IReadOnlyList<int> RawRows { get; }

        internal ProcessingIssue(JsonElement json)
        {
            Code = ExperimentalJson.String(json, "code");
            Message = ExperimentalJson.String(json, "message");
            // Row numbers are read from the "rows" key.
            RawRows = ExperimentalJson.Integers(json, "rows");
        }
    }

    public sealed class DatasetProcessingOutcome
    {
        public DatasetId Id { get; }
        public string ReportFile { get; }
        public string Status { get; }
        public int InputRows { get; }
        public int OutputRows { get; }
        public string ProcessedFile { get; }
        public IReadOnlyList<ProcessingIssue> Excluded { get; }
        public IReadOnlyList<ProcessingIssue> Qualifications { get; }

        internal DatasetProcessingOutcome(string referenceKey, string reportFile, JsonElement json)
        {
            // The reference key comes from the caller and the dataset key from "dataset_id".
            // DatasetId throws ArgumentException if either key is null or blank, so this outcome
            // compares equal to the dataset it describes.
            Id = new DatasetId(referenceKey, ExperimentalJson.String(json, "dataset_id"));
            ReportFile = reportFile;
            Status = ExperimentalJson.String(json, "status");
            // InputRows and OutputRows are required integers; a missing key throws
            // KeyNotFoundException.
            InputRows = json.GetProperty("input_rows").GetInt32();
            OutputRows = json.GetProperty("output_rows").GetInt32();
            ProcessedFile = ExperimentalJson.String(json, "file");
            // Excluded and Qualifications share the ProcessingIssue shape and are read from the
            // "excluded" and "qualifications" keys.
            Excluded = ExperimentalJson.List(json, "excluded", j => new ProcessingIssue(j));
            Qualifications = ExperimentalJson.List(json, "qualifications", j => new ProcessingIssue(j));
        }
    }
}
