/*
 * Turns versioned JSON catalogue documents into read-only objects for measured datasets: metadata,
 * summaries with per-column value ranges, and full datasets with their columns and rows.
 * ExperimentalDataset checks the format version and schema first. It then reads the metadata and
 * columns and builds a column-name index that every row receives, and it indexes rows by source
 * row number so a caller can fetch one measurement together with its paired uncertainty. All
 * parsing goes through the ExperimentalJson helpers, which turn a missing or JSON-null scalar into
 * null and a missing array into an empty list.
 */
using System; using System.Collections.Generic; using System.Collections.ObjectModel; using System.Linq; using System.Text.Json;
namespace ThermoFAST.ExperimentalData {
/// <summary>
/// Both units are compared before any value is read, so anything other than exactly "K" and "MPa"
/// (case-sensitive) throws FormatException; no conversion is attempted. The temperature and
/// pressure objects are required, while a missing volume_basis leaves VolumeBasis null.
/// </summary>
public sealed class GasVolumeReferenceConditions { public double TemperatureKelvin { get; } public double PressureMPa { get; } public string VolumeBasis { get; } internal GasVolumeReferenceConditions(JsonElement json){JsonElement t=json.GetProperty("temperature"),p=json.GetProperty("pressure");if(ExperimentalJson.String(t,"unit")!="K"||ExperimentalJson.String(p,"unit")!="MPa")throw new FormatException("Gas-volume reference conditions must use canonical units.");TemperatureKelvin=t.GetProperty("value").GetDouble();PressureMPa=p.GetProperty("value").GetDouble();VolumeBasis=ExperimentalJson.String(json,"volume_basis");}}
/// <summary>
/// When the JSON omits them, string properties are null and list properties are empty;
/// ReferenceConditions, Solid and Composition stay null unless their property is present.
/// </summary>
public sealed class DatasetMetadata { public ExperimentalDatasetType Type { get; } public DatasetSource Source { get; } public IReadOnlyList<string> Components { get; } public string TemperatureScale { get; } public string DataStatus { get; } public string ParameterDefinition { get; } public string TransitionDefinition { get; } public string PropertyDefinition { get; } public string ConditionsDefinition { get; } public string PurityRelation { get; } public string ValueRelation { get; } public string Stability { get; } public string PurityBasis { get; } public GasVolumeReferenceConditions ReferenceConditions { get; } public string Phase { get; } public IReadOnlyList<ExperimentalPhase> Phases { get; } public string Boundary { get; } public string HeatCapacityDefinition { get; } public string ExpansivityDefinition { get; } public string Direction { get; } public string CrystalForm { get; } public string CellConvention { get; } public SolidPhaseModel Solid { get; } public FixedComposition Composition { get; } public IReadOnlyList<string> Notes { get; } public IReadOnlyList<string> Processing { get; }
/// <summary>
/// A missing or unknown type throws FormatException through DatasetType, because a null string
/// falls to its default case; a missing source throws from GetProperty. PurityRelation and
/// ValueRelation become "equal" when absent or null, so callers never see null for those two.
/// </summary>
internal DatasetMetadata(JsonElement json){Type=ExperimentalJson.DatasetType(ExperimentalJson.String(json,"type"));Source=new DatasetSource(json.GetProperty("source"));Components=ExperimentalJson.Strings(json,"components");TemperatureScale=ExperimentalJson.String(json,"temperature_scale");DataStatus=ExperimentalJson.String(json,"data_status");ParameterDefinition=ExperimentalJson.String(json,"parameter_definition");TransitionDefinition=ExperimentalJson.String(json,"transition_definition");PropertyDefinition=ExperimentalJson.String(json,"property_definition");ConditionsDefinition=ExperimentalJson.String(json,"conditions_definition");PurityRelation=ExperimentalJson.String(json,"purity_relation")??"equal";ValueRelation=ExperimentalJson.String(json,"value_relation")??"equal";Stability=ExperimentalJson.String(json,"stability");PurityBasis=ExperimentalJson.String(json,"purity_basis");if(json.TryGetProperty("reference_conditions",out JsonElement reference))ReferenceConditions=new GasVolumeReferenceConditions(reference);Phase=ExperimentalJson.String(json,"phase");Phases=ExperimentalJson.List(json,"phases",j=>new ExperimentalPhase(j));Boundary=ExperimentalJson.String(json,"boundary");HeatCapacityDefinition=ExperimentalJson.String(json,"heat_capacity_definition");ExpansivityDefinition=ExperimentalJson.String(json,"expansivity_definition");Direction=ExperimentalJson.String(json,"direction");CrystalForm=ExperimentalJson.String(json,"crystal_form");CellConvention=ExperimentalJson.String(json,"cell_convention");if(json.TryGetProperty("solid",out JsonElement solid))this.Solid=new SolidPhaseModel(solid);if(json.TryGetProperty("composition",out JsonElement composition))Composition=new FixedComposition(composition);Notes=ExperimentalJson.Strings(json,"notes");Processing=ExperimentalJson.Strings(json,"processing");}}
public sealed class ColumnRange { public ExperimentalColumn Column { get; } public double? Minimum { get; } public double? Maximum { get; } public int AvailableRows { get; }
/// <summary>
/// Minimum and Maximum are null when the property is absent or JSON null, while column and
/// available_rows are required and available_rows must fit an Int32.
/// </summary>
internal ColumnRange(JsonElement json){Column=new ExperimentalColumn(json.GetProperty("column"));Minimum=ExperimentalJson.Number(json,"minimum");Maximum=ExperimentalJson.Number(json,"maximum");AvailableRows=json.GetProperty("available_rows").GetInt32();}}
/// <summary>
/// Resource is read from the JSON but kept internal, so callers outside the assembly cannot see it.
/// </summary>
public sealed class DatasetSummary { public DatasetId Id { get; } public ExperimentalDatasetType Type { get; } public PublicationReference Publication { get; } public IReadOnlyList<string> Components { get; } public int RowCount { get; } public string Table { get; } public string Phase { get; } public IReadOnlyList<ExperimentalPhase> Phases { get; } public string Boundary { get; } public string VerificationStatus { get; } public string DataStatus { get; } public bool ReviewRequired { get; } public IReadOnlyList<ColumnRange> Ranges { get; } public DatasetProcessingOutcome Outcome { get; } internal string Resource { get; }
/// <summary>
/// Outcome is supplied by the caller, not parsed. Either half of Id may be null when its key is
/// absent, but publication, row_count and review_required are required and throw when missing.
/// </summary>
internal DatasetSummary(JsonElement json,DatasetProcessingOutcome outcome){Id=new DatasetId(ExperimentalJson.String(json,"reference_key"),ExperimentalJson.String(json,"dataset_id"));Type=ExperimentalJson.DatasetType(ExperimentalJson.String(json,"type"));Publication=new PublicationReference(json.GetProperty("publication"));Components=ExperimentalJson.Strings(json,"components");RowCount=json.GetProperty("row_count").GetInt32();Table=ExperimentalJson.String(json,"table");Phase=ExperimentalJson.String(json,"phase");Phases=ExperimentalJson.List(json,"phases",j=>new ExperimentalPhase(j));Boundary=ExperimentalJson.String(json,"boundary");VerificationStatus=ExperimentalJson.String(json,"verification_status");DataStatus=ExperimentalJson.String(json,"data_status");ReviewRequired=json.GetProperty("review_required").GetBoolean();Ranges=ExperimentalJson.List(json,"ranges",j=>new ColumnRange(j));Resource=ExperimentalJson.String(json,"resource");Outcome=outcome;}}
public sealed class ExperimentalDataset {
 /// <summary>
 /// Maps each column name to its position in Columns using ordinal, case-sensitive comparison; the
 /// same instance is handed to every ExperimentalRow.
 /// </summary>
 private readonly IReadOnlyDictionary<string,int> indices;
 /// <summary>
 /// Keyed by each row's SourceRow; ToDictionary throws ArgumentException during construction if two
 /// rows share a source row number.
 /// </summary>
 private readonly IReadOnlyDictionary<int,ExperimentalRow> rowsBySource;
 /// <summary>
 /// Deferred so that the document text is produced only on the first read of ProcessedDocumentJson;
 /// Lazy's default thread-safe mode runs the factory once even with concurrent readers.
 /// </summary>
 private readonly Lazy<string> processedDocumentJson;
 public DatasetId Id {get;} public PublicationReference Publication {get;} public DatasetMetadata Metadata {get;} public IReadOnlyList<string> PaperNotes {get;} public IReadOnlyList<ExperimentalColumn> Columns {get;} public IReadOnlyList<ExperimentalRow> Rows {get;} public DatasetProcessingOutcome Outcome {get;} public string SourceFile {get;} public string ReportFile {get;} public string Schema {get;}
 public string ProcessedDocumentJson { get { return processedDocumentJson.Value; } }
 /// <summary>
 /// With no exporter, ProcessedDocumentJson returns the raw text of the incoming document element.
 /// </summary>
 internal ExperimentalDataset(JsonElement json):this(json,null){}
 internal ExperimentalDataset(JsonElement json,Func<string> exportDocument){
  // The order matters: version, then schema, where only "experimental/6" and "experimental/8"
  // pass. Columns come before rows because rows need the name index, and duplicate column names
  // throw ArgumentException in ToDictionary. The width check runs after all rows are read, so a
  // row with 5 values against 6 columns throws FormatException. Id and ReportFile are assigned
  // before Outcome because Outcome is built from them.
  ExperimentalJson.RequireVersion(json);JsonElement document=json.GetProperty("document"),dataset=document.GetProperty("dataset");Id=new DatasetId(document.GetProperty("reference").GetProperty("key").GetString(),dataset.GetProperty("id").GetString());Schema=document.GetProperty("schema").GetString();if(Schema!="experimental/6" && Schema!="experimental/8")throw new FormatException("Unsupported experimental document schema: "+Schema);Publication=new PublicationReference(json.GetProperty("publication"));Metadata=new DatasetMetadata(dataset);PaperNotes=ExperimentalJson.Strings(document,"notes");Columns=ExperimentalJson.List(dataset,"columns",j=>new ExperimentalColumn(j));indices=new ReadOnlyDictionary<string,int>(Columns.Select((c,i)=>new{c.Name,Index=i}).ToDictionary(c=>c.Name,c=>c.Index,StringComparer.Ordinal));Rows=ExperimentalJson.List(dataset,"data",j=>new ExperimentalRow(j,indices));if(Rows.Any(r=>r.Values.Count!=Columns.Count))throw new FormatException("Experimental row width differs from columns.");rowsBySource=new ReadOnlyDictionary<int,ExperimentalRow>(Rows.ToDictionary(r=>r.SourceRow));SourceFile=ExperimentalJson.String(json,"source_file");ReportFile=ExperimentalJson.String(json,"report_file");Outcome=new DatasetProcessingOutcome(Id.ReferenceKey,ReportFile,json.GetProperty("outcome"));
  // The raw text is copied into a string now, so it stays available even if the JsonDocument
  // behind the element is disposed later; otherwise the supplied exporter is called on first
  // access.
  if(exportDocument==null){string retainedDocument=document.GetRawText();processedDocumentJson=new Lazy<string>(()=>retainedDocument);}else processedDocumentJson=new Lazy<string>(exportDocument);
 }
 /// <summary>
 /// Both throw KeyNotFoundException for an unknown source row or column name rather than returning
 /// null.
 /// </summary>
 public ExperimentalRow GetRow(int sourceRow){return rowsBySource[sourceRow];} public ExperimentalColumn GetColumn(string name){return Columns[indices[name]];}
 /// <summary>
 /// Quantity is mandatory. A null phase or component means any value, matching uses exact string
 /// equality, column order is kept, and no match yields an empty list.
 /// </summary>
 public IReadOnlyList<ExperimentalColumn> FindColumns(string quantity,string phase=null,string component=null){if(quantity==null)throw new ArgumentNullException("quantity");return Array.AsReadOnly(Columns.Where(c=>c.Quantity==quantity && (phase==null || c.Phase==phase) && (component==null || c.Component==component)).ToArray());}
 /// <summary>
 /// An unknown name throws KeyNotFoundException from GetColumn, and an identifier or uncertainty
 /// column throws ArgumentException. The result is the single column whose Uncertainty.Target
 /// equals the name. It is null when there is none, and SingleOrDefault throws
 /// InvalidOperationException if two columns target the same measurement.
 /// </summary>
 public ExperimentalColumn GetUncertaintyColumn(string measurementColumn){ExperimentalColumn measurement=GetColumn(measurementColumn);if(measurement.IsIdentifier||measurement.IsUncertainty)throw new ArgumentException("Select a measurement column.","measurementColumn");return Columns.SingleOrDefault(c=>c.Uncertainty?.Target==measurementColumn);}
 /// <summary>
 /// Lookups run as row, column, then uncertainty column, so an unknown row fails first. For
 /// example, source row 3 and column "T", with a column "u(T)" targeting "T", yield row["T"],
 /// row["u(T)"] and the descriptor of "u(T)". Without a paired column, both the uncertainty value
 /// and the descriptor are null.
 /// </summary>
 public ExperimentalMeasurement GetMeasurement(int sourceRow,string columnName){ExperimentalRow row=GetRow(sourceRow);ExperimentalColumn measurement=GetColumn(columnName);ExperimentalColumn uncertaintyColumn=GetUncertaintyColumn(columnName);return new ExperimentalMeasurement(row[columnName],measurement,uncertaintyColumn==null?default(double?):row[uncertaintyColumn.Name],uncertaintyColumn?.Uncertainty);}}

/// <summary>
/// Tolerant readers shared by every parser in this namespace; each returns null or empty for an
/// absent property instead of throwing.
/// </summary>
internal static class ExperimentalJson {
 /// <summary>
 /// format_version must be exactly 1. If the property is absent, GetProperty throws
 /// KeyNotFoundException before the version is compared.
 /// </summary>
 internal static void RequireVersion(JsonElement json){if(json.GetProperty("format_version").GetInt32()!=1)throw new FormatException("Unsupported experimental catalogue format.");}
 /// <summary>
 /// A present value that is not a JSON string, such as a number, makes GetString throw
 /// InvalidOperationException.
 /// </summary>
 internal static string String(JsonElement json,string name){JsonElement value;return json.TryGetProperty(name,out value)&&value.ValueKind!=JsonValueKind.Null?value.GetString():null;}
 /// <summary>
 /// The same absent-or-null rule applies to numbers; Integer throws FormatException for a value
 /// like 2.5 or one outside the Int32 range.
 /// </summary>
 internal static double? Number(JsonElement json,string name){JsonElement value;return json.TryGetProperty(name,out value)&&value.ValueKind!=JsonValueKind.Null?value.GetDouble():default(double?);}internal static int? Integer(JsonElement json,string name){JsonElement value;return json.TryGetProperty(name,out value)&&value.ValueKind!=JsonValueKind.Null?value.GetInt32():default(int?);}
 /// <summary>
 /// An absent property yields an empty array, but a property that is present and JSON null reaches
 /// EnumerateArray, which throws InvalidOperationException. ToArray reads every element eagerly, so
 /// bad elements fail during construction rather than on later enumeration.
 /// </summary>
 internal static IReadOnlyList<T> List<T>(JsonElement json,string name,Func<JsonElement,T> read){JsonElement value;return Array.AsReadOnly(json.TryGetProperty(name,out value)?value.EnumerateArray().Select(read).ToArray():new T[0]);}
 /// <summary>
 /// A JSON null element inside the array becomes a null string, because GetString returns null for
 /// that kind.
 /// </summary>
 internal static IReadOnlyList<string> Strings(JsonElement json,string name){return List(json,name,j=>j.GetString());}internal static IReadOnlyList<int> Integers(JsonElement json,string name){return List(json,name,j=>j.GetInt32());}
 /// <summary>
 /// Matching is exact and case-sensitive, so "Density" or a null value throws FormatException
 /// naming the rejected value. Adding a dataset kind needs both an enum member and a case here.
 /// </summary>
 internal static ExperimentalDatasetType DatasetType(string value){switch(value){case"density":return ExperimentalDatasetType.Density;case"heat_capacity":return ExperimentalDatasetType.HeatCapacity;case"sound_speed":return ExperimentalDatasetType.SoundSpeed;case"solid_expansivity":return ExperimentalDatasetType.SolidExpansivity;case"crystal_unit_cell_volume":return ExperimentalDatasetType.CrystalUnitCellVolume;case"phase_equilibrium":return ExperimentalDatasetType.PhaseEquilibrium;case"gas_water_content":return ExperimentalDatasetType.GasWaterContent;case"hydrate_decomposition_rate_constant":return ExperimentalDatasetType.HydrateDecompositionRateConstant;case"second_virial_coefficient":return ExperimentalDatasetType.SecondVirialCoefficient;case"third_virial_coefficient":return ExperimentalDatasetType.ThirdVirialCoefficient;case"reference_vapor_pressure":return ExperimentalDatasetType.ReferenceVaporPressure;case"model_parameter":return ExperimentalDatasetType.ModelParameter;case"sample_composition":return ExperimentalDatasetType.SampleComposition;case"sample_purity":return ExperimentalDatasetType.SamplePurity;case"thermal_transition":return ExperimentalDatasetType.ThermalTransition;case"hydrate_formation_time":return ExperimentalDatasetType.HydrateFormationTime;case"specific_phase_transition_enthalpy":return ExperimentalDatasetType.SpecificPhaseTransitionEnthalpy;case"phase_transition_heat":return ExperimentalDatasetType.PhaseTransitionHeat;case"solvent_mass_normalized_volume":return ExperimentalDatasetType.SolventMassNormalizedVolume;case"hydrate_growth_velocity":return ExperimentalDatasetType.HydrateGrowthVelocity;case"phase_conversion":return ExperimentalDatasetType.PhaseConversion;case"phase_mass_fraction":return ExperimentalDatasetType.PhaseMassFraction;case"relative_pressure_reduction":return ExperimentalDatasetType.RelativePressureReduction;case"phase_volume":return ExperimentalDatasetType.PhaseVolume;case"phase_mole_fraction":return ExperimentalDatasetType.PhaseMoleFraction;case"reynolds_number":return ExperimentalDatasetType.ReynoldsNumber;case"spectral_wavenumber":return ExperimentalDatasetType.SpectralWavenumber;case"nmr_chemical_shift":return ExperimentalDatasetType.NmrChemicalShift;case"spatial_extent":return ExperimentalDatasetType.SpatialExtent;case"crystal_growth_velocity":return ExperimentalDatasetType.CrystalGrowthVelocity;case"relative_change":return ExperimentalDatasetType.RelativeChange;case"fugacity_coefficient":return ExperimentalDatasetType.FugacityCoefficient;case"water_content_enhancement":return ExperimentalDatasetType.WaterContentEnhancement;case"dynamic_viscosity":return ExperimentalDatasetType.DynamicViscosity;case"refractive_index":return ExperimentalDatasetType.RefractiveIndex;case"temperature_difference":return ExperimentalDatasetType.TemperatureDifference;case"experimental_run_conditions":return ExperimentalDatasetType.ExperimentalRunConditions;case"hydration_number":return ExperimentalDatasetType.HydrationNumber;case"property_specification":return ExperimentalDatasetType.PropertySpecification;case"model_validation":return ExperimentalDatasetType.ModelValidation;case"phase_transition_enthalpy":return ExperimentalDatasetType.PhaseTransitionEnthalpy;case"fugacity":return ExperimentalDatasetType.Fugacity;case"hydrate_cage_occupancy":return ExperimentalDatasetType.HydrateCageOccupancy;case"water_activity":return ExperimentalDatasetType.WaterActivity;default:throw new FormatException("Unsupported experimental dataset type: "+value);}}
 /// <summary>
 /// True when the stored name reads back as the given type; an unknown name gives false.
 /// </summary>
 internal static bool IsDatasetType(string value,ExperimentalDatasetType type){try{return DatasetType(value)==type;}catch(FormatException){return false;}}
}

/// <summary>
/// Only settable criteria live here; nullable Type and ReviewRequired allow a criterion to be left
/// unset, and nothing in this class applies the filter.
/// </summary>
public sealed class DatasetQuery { public ExperimentalDatasetType? Type {get;set;} public IEnumerable<string> Components {get;set;} public ComponentMatch ComponentMatch {get;set;} public string ReferenceKey {get;set;} public string VerificationStatus {get;set;} public string ConversionStatus {get;set;} public bool? ReviewRequired {get;set;} public string PhaseKind {get;set;} public string Boundary {get;set;} public string Quantity {get;set;} }
}
