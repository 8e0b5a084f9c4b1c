/*
 * Turns catalogue summaries and loaded experimental datasets into display models for a browser, a
 * merged table and plots. CatalogueDatasetItem derives titles, property, equilibrium and system
 * labels, status text and a ModelSource from a DatasetSummary, and loads the full dataset through
 * ExperimentalDataCatalogue.Default only when first asked. CatalogueTableRow pairs an item with
 * one raw row and holds a CatalogueCells map of values and tooltips keyed by column key.
 * CatalogueTableColumn builds identity strings, so columns from different datasets that share
 * quantity, unit, phase, component and definition can fall into one merged column, and builds
 * their unit-bearing labels. CataloguePlotAxis records which column of each dataset feeds an axis
 * and reads row values through it, with "source_row" standing for the row number itself.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using ThermoFAST.ExperimentalData;
using ThermoFAST.ModelSources;

namespace ThermoFAST
{
    /// <summary>
    /// Display model for one catalogue dataset. Every label except SourceInfo is recomputed from
    /// Summary on each read, so the item holds no copies that could drift from the summary.
    /// </summary>
    sealed class CatalogueDatasetItem
    {
        /// <summary>
        /// PhaseLabel returns these for two-phase liquid and vapor data with a bubble_point or
        /// dew_point boundary. They are internal constants, so other code can compare against
        /// exactly the text produced here.
        /// </summary>
        internal const string BubblePointLabel = "Bubble point";
        internal const string DewPointLabel = "Dew point";

        /// <summary>
        /// Cache behind the Dataset property. It stays null until Dataset is first read.
        /// </summary>
        ExperimentalDataset dataset;
        public DatasetSummary Summary { get; }
        public int ColourIndex { get; }
        public string Equilibrium => PhaseLabel(Summary);
        public string Property => TypeLabel(Summary.Type);
        public string System => SystemLabel(Summary.Components);
        public ModelSource SourceInfo { get; }
        public string SourceLabel => SourceInfo.SourceLabel;
        /// <summary>
        /// With SourceLabel "S" and Table "Table 3" the title is "S · Table 3". A null, empty or
        /// whitespace table leaves just "S".
        /// </summary>
        public string Title => !string.IsNullOrWhiteSpace(Summary.Table)
            ? SourceLabel + " · " + Summary.Table
            : SourceLabel;
        /// <summary>
        /// Two lines: property and equilibrium on the first, the sorted component system on the
        /// second.
        /// </summary>
        public string Description => Property + " · " + Equilibrium + "\n" + System;
        /// <summary>
        /// Null entries are dropped before joining, so with nothing to report the result is an
        /// empty string. DataStatus is checked for null before Words, so a missing status adds
        /// nothing rather than "Unspecified". A status such as "as_published" shows as "as
        /// published".
        /// </summary>
        public string StatusDetails => string.Join(" · ", new[]
        {
            Summary.DataStatus == null ? null : Words(Summary.DataStatus),
            Summary.Outcome.Status == "partial" ? "partial conversion" : null,
            Summary.ReviewRequired ? "review required" : null,
        }.Where(value => value != null));
        /// <summary>
        /// For example, "12 rows", or "12 rows · partial conversion · review required" when both
        /// flags apply. The separator is added only when StatusDetails is non-empty. RowCount is
        /// concatenated without digit grouping.
        /// </summary>
        public string Status => Summary.RowCount + " rows" + (StatusDetails.Length == 0 ? "" : " · " + StatusDetails);
        public string Tooltip => Summary.Publication.Citation + Environment.NewLine + Summary.Id;
        /// <summary>
        /// Loads the dataset on first access and reuses it afterwards. A null result is not
        /// remembered, because ?? tries the load again on the next read.
        /// </summary>
        public ExperimentalDataset Dataset => dataset ?? (dataset = ExperimentalDataCatalogue.Default.Load(Summary.Id));

        /// <summary>
        /// Builds the ModelSource once from the publication reference. Later reads of SourceLabel
        /// and the row properties go through that object.
        /// </summary>
        public CatalogueDatasetItem(DatasetSummary summary, int colourIndex)
        {
            Summary = summary;
            ColourIndex = colourIndex;
            PublicationReference publication = summary.Publication;
            string url = publication.Url;
            // An explicit Url always wins. Only when it is blank and a DOI is present does the
            // link become the doi.org resolver form. If both are blank, the original Url value is
            // passed on unchanged.
            if (string.IsNullOrWhiteSpace(url) && !string.IsNullOrWhiteSpace(publication.Doi))
            {
                url = "https://doi.org/" + publication.Doi;
            }

            SourceInfo = new ModelSource(
                publication.Key,
                publication.Citation,
                url,
                publication.JessId);
        }

        /// <summary>
        /// Replaces underscores with spaces and changes nothing else, so "dew_point" becomes "dew
        /// point" without capitalisation. A null input gives "Unspecified". Every label built with
        /// Words relies on this null fallback.
        /// </summary>
        internal static string Words(string value)
        {
            return value?.Replace('_', ' ') ?? "Unspecified";
        }

        /// <summary>
        /// Sorting with ordinal comparison makes the label independent of input order. {"water",
        /// "methane"} gives "methane + water". Uppercase names sort before lowercase ones,
        /// duplicates are kept, and an empty list gives "".
        /// </summary>
        internal static string SystemLabel(IEnumerable<string> components)
        {
            return string.Join(
                " + ",
                components.OrderBy(c => c, StringComparer.Ordinal));
        }

        /// <summary>
        /// Any enum value without a case throws ArgumentOutOfRangeException. A new
        /// ExperimentalDatasetType therefore needs a case here, or reading Property for such a
        /// dataset throws.
        /// </summary>
        internal static string TypeLabel(ExperimentalDatasetType type)
        {
            switch (type)
            {
                case ExperimentalDatasetType.Density: return "Density";
                case ExperimentalDatasetType.HeatCapacity: return "Heat capacity";
                case ExperimentalDatasetType.SpeedOfSound: return "Speed of sound";
                case ExperimentalDatasetType.SolidExpansivity: return "Solid expansivity";
                case ExperimentalDatasetType.UnitCellVolume: return "Crystal unit-cell volume";
                case ExperimentalDatasetType.PhaseEquilibrium: return "Phase equilibrium";
                case ExperimentalDatasetType.GasWaterContent: return "Gas water content";
                case ExperimentalDatasetType.HydrateDecompositionRateConstant: return "Hydrate decomposition rate constant";
                case ExperimentalDatasetType.SecondVirialCoefficient: return "Second virial coefficient";
                case ExperimentalDatasetType.ThirdVirialCoefficient: return "Third virial coefficient";
                case ExperimentalDatasetType.ReferenceVaporPressure: return "Reference vapor pressure";
                case ExperimentalDatasetType.ModelParameter: return "Model parameter";
                case ExperimentalDatasetType.SampleComposition: return "Sample composition";
                case ExperimentalDatasetType.SamplePurity: return "Sample purity";
                case ExperimentalDatasetType.ThermalTransition: return "Thermal transition";
                case ExperimentalDatasetType.HydrateFormationTime: return "Hydrate formation time";
                case ExperimentalDatasetType.TemperatureDifference: return "Temperature difference";
                case ExperimentalDatasetType.ExperimentalRunConditions: return "Experimental run conditions";
                case ExperimentalDatasetType.HydrationNumber: return "Hydration number";
                case ExperimentalDatasetType.PropertySpecification: return "Property specification";
                case ExperimentalDatasetType.ModelValidation: return "Model validation";
                case ExperimentalDatasetType.PhaseTransitionEnthalpy: return "Phase transition enthalpy";
                case ExperimentalDatasetType.MassSpecificPhaseTransitionEnthalpy: return "Mass-specific phase transition enthalpy";
                case ExperimentalDatasetType.TotalPhaseTransitionHeat: return "Total phase transition heat";
                case ExperimentalDatasetType.VolumePerSolventMass: return "Volume per solvent mass";
                case ExperimentalDatasetType.HydrateGrowthVelocity: return "Hydrate growth velocity";
                case ExperimentalDatasetType.PhaseConversionYield: return "Phase conversion yield";
                case ExperimentalDatasetType.PhaseMassFraction: return "Phase mass fraction";
                case ExperimentalDatasetType.RelativePressureReduction: return "Relative pressure reduction";
                case ExperimentalDatasetType.PhaseVolume: return "Phase volume";
                case ExperimentalDatasetType.PhaseMoleFraction: return "Phase mole fraction";
                case ExperimentalDatasetType.ReynoldsNumber: return "Reynolds number";
                case ExperimentalDatasetType.SpectralWavenumber: return "Spectral wavenumber";
                case ExperimentalDatasetType.NmrChemicalShift: return "NMR chemical shift";
                case ExperimentalDatasetType.SpatialExtent: return "Spatial extent";
                case ExperimentalDatasetType.CrystalGrowthVelocity: return "Crystal growth velocity";
                case ExperimentalDatasetType.RelativeChange: return "Relative change";
                case ExperimentalDatasetType.FugacityCoefficient: return "Fugacity coefficient";
                case ExperimentalDatasetType.WaterContentEnhancementFactor: return "Water-content enhancement";
                case ExperimentalDatasetType.DynamicViscosity: return "Dynamic viscosity";
                case ExperimentalDatasetType.RefractiveIndex: return "Refractive index";
                case ExperimentalDatasetType.Fugacity: return "Fugacity";
                case ExperimentalDatasetType.SpaceOccupancy: return "Hydrate cage occupancy";
                case ExperimentalDatasetType.WaterActivity: return "Water activity";
                default: throw new ArgumentOutOfRangeException(nameof(type));
            }
        }

        /// <summary>
        /// Datasets that are not phase equilibria are labelled from their single Phase field. Phase
        /// equilibria are classified by phase count together with the set of phase kinds. Any case
        /// that matches no abbreviation falls back to listing the phases.
        /// </summary>
        internal static string PhaseLabel(DatasetSummary summary)
        {
            if (summary.Type != ExperimentalDatasetType.PhaseEquilibrium)
            {
                return Words(summary.Phase);
            }

            // The set drops duplicates and order, so two liquid phases reduce to {"liquid"}. Each
            // test below therefore pairs the set with the phase count.
            HashSet<string> kinds = new HashSet<string>(
                summary.Phases.Select(p => p.Kind));
            if (summary.Phases.Count == 2)
            {
                if (kinds.SetEquals(new[] { "solid", "liquid" })) return "SLE";
                if (kinds.SetEquals(new[] { "solid", "vapor" })) return "SVE";
                // Liquid plus vapor is the only pair that also looks at Boundary. Any boundary
                // other than the two named ones, null included, gives plain "VLE".
                if (kinds.SetEquals(new[] { "liquid", "vapor" }))
                {
                    switch (summary.Boundary)
                    {
                        case "bubble_point": return BubblePointLabel;
                        case "dew_point": return DewPointLabel;
                        default: return "VLE";
                    }
                }
                // This is reached only with two phases whose kinds collapse to one set entry,
                // meaning both phases are liquid.
                if (kinds.SetEquals(new[] { "liquid" })) return "LLE";
            }
            // Three phases with three distinct kinds means exactly one solid, one liquid and one
            // vapor phase.
            if (summary.Phases.Count == 3
                && kinds.SetEquals(new[]
                {
                    "solid",
                    "liquid",
                    "vapor",
                }))
            {
                return "SLVE";
            }

            // Fallback that keeps the phase order. Liquid, liquid and vapor phases give "liquid +
            // liquid + vapor". A solid with crystal form "I" shows as "solid (I)", and a null kind
            // shows as "Unspecified".
            return string.Join(
                " + ",
                summary.Phases.Select(p => Words(p.Kind) + (p.CrystalForm != null
                    ? " (" + p.CrystalForm + ")"
                    : "")));
        }

        /// <summary>
        /// True only for phase-equilibrium data with exactly two components and exactly two phases
        /// whose kinds are solid with liquid, or solid with vapor. These are the same kind tests as
        /// PhaseLabel's SLE and SVE cases, narrowed to binary systems.
        /// </summary>
        internal static bool IsBinarySleSve(DatasetSummary summary)
        {
            if (summary.Type != ExperimentalDatasetType.PhaseEquilibrium
                || summary.Components.Count != 2
                || summary.Phases.Count != 2)
            {
                return false;
            }

            HashSet<string> kinds = new HashSet<string>(
                summary.Phases.Select(p => p.Kind));
            return kinds.SetEquals(new[] { "solid", "liquid" })
                || kinds.SetEquals(new[] { "solid", "vapor" });
        }
    }

    /// <summary>
    /// Simpler list entry whose display strings are all fixed at construction. Unlike
    /// CatalogueDatasetItem, it does not look back at any summary.
    /// </summary>
    sealed class LiteratureDatasetItem
    {
        public string SourceKey { get; }
        public string Title { get; }
        public string Description { get; }
        public string Status { get; }
        public string Tooltip { get; }

        public LiteratureDatasetItem(
            string sourceKey,
            string title,
            string description,
            int rowCount,
            string reference)
        {
            SourceKey = sourceKey;
            Title = title;
            Description = description;
            // "N0" formats with the current culture's group separator, so 1234 shows as "1,234
            // rows" under an English culture.
            Status = rowCount.ToString("N0") + " rows";
            // Only a null reference falls back to the title. An empty reference string is kept as
            // is.
            Tooltip = reference ?? title;
        }
    }

    /// <summary>
    /// One table value together with a tooltip built once from its column's metadata.
    /// </summary>
    sealed class CatalogueCell
    {
        public double? Value { get; }
        public string Tooltip { get; }

        public CatalogueCell(double? value, ExperimentalColumn column)
        {
            Value = value;
            // The first line reads name · origin · unit. A null Origin is shown as "origin
            // unspecified".
            Tooltip = column.Name + " · "
                + (column.Origin ?? "origin unspecified") + " · "
                + column.Unit;
            if (column.Uncertainty != null)
            {
                UncertaintyDefinition u = column.Uncertainty;
                // Optional parts are appended only when present. Kind "standard", basis "absolute"
                // and coverage factor 2 with no confidence or qualifier give "standard · absolute
                // · k=2".
                Tooltip += "\n" + u.Kind + " · " + u.Basis
                    + (u.CoverageFactor.HasValue ? " · k=" + u.CoverageFactor.Value : "")
                    + (u.ConfidenceLevel.HasValue ? " · confidence=" + u.ConfidenceLevel.Value : "")
                    + (u.Qualifier == null ? "" : " · " + u.Qualifier);
            }
            if (column.Description != null)
            {
                Tooltip += "\n" + column.Description;
            }
            // The count is read directly, so NormalizationComponents must not be null. The
            // denominator line lists those components and the composition role.
            if (column.NormalizationComponents.Count > 0)
            {
                Tooltip += "\nDenominator: "
                    + string.Join(" + ", column.NormalizationComponents)
                    + " · " + column.CompositionRole;
            }
        }
    }

    /// <summary>
    /// One raw row of one dataset in the merged table. All descriptive columns are passed through
    /// from the owning item. Cells starts empty and is filled through its indexer.
    /// </summary>
    sealed class CatalogueTableRow : ComparisonTableRow
    {
        public CatalogueDatasetItem Item { get; }
        public ExperimentalRow RawRow { get; }
        public CatalogueCells Cells { get; } = new CatalogueCells();
        public ModelSource SourceInfo => Item.SourceInfo;
        public string SourceLabel => SourceInfo.SourceLabel;
        public string SourceKey => SourceInfo.SourceKey;
        public string DatasetLabel => Item.Summary.Id.DatasetKey;
        public string Table => Item.Summary.Table;
        public string Equilibrium => Item.Equilibrium;
        public string Property => Item.Property;
        public string System => Item.System;
        /// <summary>
        /// Passed through Words, so a dataset without a boundary shows "Unspecified" rather than a
        /// blank.
        /// </summary>
        public string Boundary => CatalogueDatasetItem.Words(Item.Summary.Boundary);
        public int SourceRow => RawRow.SourceRow;

        public CatalogueTableRow(CatalogueDatasetItem item, ExperimentalRow row)
        {
            Item = item;
            RawRow = row;
        }
    }

    /// <summary>
    /// Cells keyed by merged-table column key. The getter returns null for unknown keys instead of
    /// throwing, so any row can be asked for any column. The setter adds a cell or replaces an
    /// existing one.
    /// </summary>
    sealed class CatalogueCells
    {
        readonly Dictionary<string, CatalogueCell> cells =
            new Dictionary<string, CatalogueCell>();

        public CatalogueCell this[string key]
        {
            get { CatalogueCell cell; return cells.TryGetValue(key, out cell) ? cell : null; }
            set { cells[key] = value; }
        }
    }

    sealed class CatalogueTableColumn
    {
        public string Key { get; }
        public string Identity { get; }
        public string Label { get; }

        public CatalogueTableColumn(string key, string identity, string label)
        {
            Key = key;
            Identity = identity;
            Label = label;
        }

        /// <summary>
        /// Joins everything that decides whether two columns are comparable into one pipe-separated
        /// string. Equal strings from different datasets let their columns share a merged column.
        /// Null fields concatenate as empty, so null and "" produce the same identity.
        /// </summary>
        public static string IdentityOf(
            ExperimentalDataset dataset,
            ExperimentalColumn column)
        {
            if (column.IsUncertainty)
            {
                UncertaintyDefinition u = column.Uncertainty;
                // An uncertainty column's identity embeds its target column's full identity, and
                // this is recursive. Uncertainties therefore merge only when their targets would
                // merge and their unit, kind, basis, k, confidence and qualifier all match.
                return "u|"
                    + IdentityOf(dataset, dataset.GetColumn(u.Target)) + "|"
                    + u.Unit + "|" + u.Kind + "|" + u.Basis + "|"
                    + u.CoverageFactor + "|" + u.ConfidenceLevel + "|"
                    + u.Qualifier;
            }

            // Definition is part of the key, so the same quantity and unit measured on a different
            // basis stays in a separate column. Normalization components are sorted ordinally, so
            // their listed order does not matter.
            return column.Quantity + "|" + column.Unit + "|"
                + PhaseIdentity(dataset, column) + "|"
                + column.Component + "|" + Definition(dataset, column) + "|"
                + column.CompositionRole + "|"
                + string.Join(
                    "+",
                    column.NormalizationComponents.OrderBy(
                        c => c,
                        StringComparer.Ordinal));
        }

        /// <summary>
        /// Combines the column's phase id with that phase's kind, component and crystal form from
        /// the metadata. A vapor phase "V" with no component or form gives "V:vapor::". If no phase
        /// has that id, only the id is used. If several do, the first wins.
        /// </summary>
        static string PhaseIdentity(
            ExperimentalDataset dataset,
            ExperimentalColumn column)
        {
            ExperimentalPhase phase = dataset.Metadata.Phases.FirstOrDefault(
                p => p.Id == column.Phase);
            return column.Phase
                + (phase == null
                    ? ""
                    : ":" + phase.Kind + ":" + phase.Component + ":" + phase.CrystalForm);
        }

        /// <summary>
        /// Returns text describing the basis that a value of this column is defined on. It feeds
        /// both identities and labels. Tests run in order and the first match wins, so the two
        /// dataset-type checks take precedence over the per-quantity checks. Quantities with no
        /// rule give "", which NameOf treats as no definition.
        /// </summary>
        internal static string Definition(
            ExperimentalDataset dataset,
            ExperimentalColumn column)
        {
            DatasetMetadata metadata = dataset.Metadata;
            // Any relation other than "equal", null included, produces a suffix. "less_than" gives
            // "; actual value less than tabulated bound", and null gives "; actual value
            // Unspecified tabulated bound". Only some branches below append it.
            string valueRelation = metadata.ValueRelation == "equal"
                ? ""
                : "; actual value " + CatalogueDatasetItem.Words(metadata.ValueRelation)
                    + " tabulated bound";
            if (dataset.Metadata.Type
                    == ExperimentalDatasetType.PhaseVolume
                && column.Quantity == "volume")
            {
                return metadata.PropertyDefinition
                    ?? column.Description
                    ?? "unspecified phase-volume basis";
            }
            // This catches every column of a run-conditions dataset, temperature and pressure
            // included. The column name is part of the text, so different columns never share an
            // identity here.
            if (dataset.Metadata.Type
                    == ExperimentalDatasetType.ExperimentalRunConditions)
            {
                return (metadata.ConditionsDefinition
                    ?? "unspecified experimental conditions")
                    + "; " + column.Name
                    + (column.Description == null
                        ? ""
                        : ": " + column.Description);
            }
            if (column.Quantity == "validation_statistic"
                || column.Quantity == "observation_count")
            {
                return metadata.PropertyDefinition
                    ?? column.Description
                    ?? column.Name;
            }
            if (column.Quantity == "mole_fraction_difference"
                || column.Quantity == "pressure_difference"
                || column.Quantity == "relative_deviation"
                || column.Quantity == "lattice_parameter"
                || column.Quantity == "amount_of_substance"
                || column.Quantity == "equilibrium_reference_pressure"
                || column.Quantity == "distribution_ratio")
            {
                return column.Description ?? column.Name;
            }
            if (column.Quantity == "temperature_difference")
            {
                string definition = metadata.PropertyDefinition
                    ?? metadata.ParameterDefinition
                    ?? "unspecified definition";
                // When a dataset has several temperature-difference columns, the column name and
                // description are appended. Without this they would get the same identity and the
                // same label.
                if (dataset.Columns.Count(
                        c => c.Quantity == "temperature_difference") > 1)
                {
                    definition += "; " + column.Name
                        + (column.Description == null
                            ? ""
                            : ": " + column.Description);
                }
                return definition + valueRelation;
            }
            // Purity uses its own relation field in place of ValueRelation, with the same "actual
            // … tabulated bound" wording.
            if (column.Quantity == "sample_purity")
            {
                return (metadata.PurityBasis
                    ?? "unspecified purity basis")
                    + (metadata.PurityRelation == "equal"
                        ? ""
                        : "; actual purity "
                            + CatalogueDatasetItem.Words(metadata.PurityRelation)
                            + " tabulated bound");
            }
            if (column.Quantity == "hydration_number"
                || column.Quantity == "fugacity"
                || column.Quantity == "cage_occupancy"
                || column.Quantity == "water_activity"
                || column.Quantity == "fugacity_coefficient"
                || column.Quantity == "water_content_enhancement_factor"
                || column.Quantity == "dynamic_viscosity"
                || column.Quantity == "refractive_index"
                || column.Quantity == "solvent_mass_normalized_volume"
                || column.Quantity == "hydrate_growth_velocity"
                || column.Quantity == "phase_conversion_fraction"
                || column.Quantity == "phase_mass_fraction"
                || column.Quantity == "phase_mole_fraction"
                || column.Quantity == "reynolds_number"
                || column.Quantity == "spectral_wavenumber"
                || column.Quantity == "nmr_chemical_shift"
                || column.Quantity == "spatial_extent"
                || column.Quantity == "crystal_growth_velocity"
                || column.Quantity == "relative_change"
                || column.Quantity == "relative_pressure_reduction")
            {
                return (metadata.PropertyDefinition ?? "unspecified definition")
                    + valueRelation;
            }
            if (column.Quantity == "molar_transition_enthalpy"
                || column.Quantity == "specific_transition_enthalpy"
                || column.Quantity == "transition_heat")
            {
                return (metadata.PropertyDefinition
                        ?? "unspecified reference-material basis")
                    + "; " + (metadata.TransitionDefinition
                        ?? "unspecified transition and sign convention")
                    + valueRelation;
            }
            // Builds the same bound suffix as valueRelation, but with "unspecified property" as
            // the default text.
            if (column.Quantity == "specified_property"
                || column.Quantity == "hydrate_formation_time")
            {
                return (metadata.PropertyDefinition ?? "unspecified property")
                    + (metadata.ValueRelation == "equal"
                        ? ""
                        : "; actual value "
                            + CatalogueDatasetItem.Words(metadata.ValueRelation)
                            + " tabulated bound");
            }
            // Matches by substring, so molar_heat_capacity and any other quantity containing
            // "heat_capacity" share the heat-capacity definition. No earlier branch names such a
            // quantity.
            if (column.Quantity.Contains("heat_capacity"))
            {
                return metadata.HeatCapacityDefinition
                    ?? "unspecified definition";
            }
            if (column.Quantity == "solid_expansivity")
            {
                return (metadata.ExpansivityDefinition
                        ?? "unspecified definition")
                    + (metadata.Direction == null
                        ? ""
                        : ", " + metadata.Direction);
            }
            if (column.Quantity == "unit_cell_volume")
            {
                return (metadata.CellConvention
                        ?? "unspecified cell convention")
                    + (metadata.CrystalForm == null
                        ? ""
                        : ", " + metadata.CrystalForm);
            }
            if (column.Quantity == "gas_water_content")
            {
                GasVolumeReferenceConditions conditions =
                    metadata.ReferenceConditions;
                // "G17" with the invariant culture prints round-trippable digits, so equal doubles
                // always produce equal identity text. The digits can be long: 273.15 prints as
                // 273.14999999999998.
                return conditions == null
                    ? "unspecified gas-volume reference"
                    : conditions.TemperatureKelvin.ToString(
                            "G17",
                            CultureInfo.InvariantCulture)
                        + " K, "
                        + conditions.PressureMPa.ToString(
                            "G17",
                            CultureInfo.InvariantCulture)
                        + " MPa, "
                        + conditions.VolumeBasis;
            }
            if (column.Quantity == "hydrate_decomposition_rate_constant"
                || column.Quantity == "second_virial_coefficient"
                || column.Quantity == "third_virial_coefficient"
                || column.Quantity == "reference_vapor_pressure"
                || column.Quantity == "model_parameter")
            {
                return metadata.ParameterDefinition
                    ?? "unspecified definition";
            }
            // Quantities such as temperature, pressure and mole fraction get no definition text.
            return "";
        }

        /// <summary>
        /// Gives "name / unit" for data columns. Uncertainty columns get "u(target name) / unit"
        /// plus a second line with kind, basis and any k, confidence and qualifier. An absolute
        /// uncertainty on a mole fraction with unit "1" therefore reads ".../ mol/mol".
        /// </summary>
        public static string LabelOf(
            ExperimentalDataset dataset,
            ExperimentalColumn column)
        {
            if (column.IsUncertainty)
            {
                ExperimentalColumn target = dataset.GetColumn(column.Uncertainty.Target);
                // For a relative basis, null is passed as the quantity, so a unit of "1" stays "1"
                // instead of becoming mol/mol.
                return "u(" + NameOf(dataset, target) + ") / "
                    + UnitOf(column.Unit, column.Uncertainty.Basis == "relative"
                        ? null
                        : target.Quantity)
                    + "\n" + column.Uncertainty.Kind + ", "
                    + column.Uncertainty.Basis
                    + (column.Uncertainty.CoverageFactor.HasValue
                        ? ", k=" + column.Uncertainty.CoverageFactor.Value
                        : "")
                    + (column.Uncertainty.ConfidenceLevel.HasValue
                        ? ", confidence="
                            + column.Uncertainty.ConfidenceLevel.Value
                        : "")
                    + (column.Uncertainty.Qualifier == null
                        ? ""
                        : ", " + CatalogueDatasetItem.Words(
                            column.Uncertainty.Qualifier));
            }
            return NameOf(dataset, column) + " / "
                + UnitOf(column.Unit, column.Quantity);
        }

        /// <summary>
        /// Only the dimensionless unit "1" on a mole-fraction quantity is rewritten. Every other
        /// unit is returned unchanged.
        /// </summary>
        internal static string UnitOf(string unit, string quantity)
        {
            return unit == "1" && quantity == "mole_fraction" ? "mol/mol" : unit;
        }

        /// <summary>
        /// Cases that return directly build their own full name. Cases that break out get
        /// Definition appended in parentheses, passed through Words, so underscores in the
        /// definition text also become spaces.
        /// </summary>
        static string NameOf(ExperimentalDataset dataset, ExperimentalColumn column)
        {
            string name;
            switch (column.Quantity)
            {
                case "temperature": return "Temperature";
                case "pressure": return "Pressure";
                case "partial_pressure": return column.Component + " partial pressure";
                case "mass_density": name = "Mass density"; break;
                case "molar_density": name = "Molar density"; break;
                case "molar_heat_capacity": name = "Molar heat capacity"; break;
                case "sound_speed": name = "Speed of sound"; break;
                case "solid_expansivity": name = "Solid expansivity"; break;
                case "unit_cell_volume": name = "Unit-cell volume"; break;
                case "amount_of_substance":
                case "volume":
                    name = CatalogueDatasetItem.Words(column.Name);
                    break;
                // A null phase reads as "overall". Component "CO2" with no phase gives "overall
                // CO2 mole fraction". A phase id is passed through Words as it stands.
                case "mole_fraction":
                    return CatalogueDatasetItem.Words(
                            column.Phase ?? "overall")
                        + " " + column.Component + " mole fraction";
                case "normalized_mole_fraction":
                case "normalized_volume_fraction":
                case "prepared_mass_fraction":
                case "prepared_molar_concentration":
                    // Component "A", quantity "prepared_mass_fraction", components ["A", "B"] and
                    // role "r" with no phase give "A prepared mass fraction (A + B; r)". The
                    // components are shown in stored order, not sorted as they are in IdentityOf.
                    return (column.Phase == null
                            ? ""
                            : CatalogueDatasetItem.Words(column.Phase) + " ")
                        + column.Component + " "
                        + CatalogueDatasetItem.Words(column.Quantity)
                        + " (" + string.Join(
                            " + ",
                            column.NormalizationComponents) + "; "
                        + CatalogueDatasetItem.Words(column.CompositionRole) + ")";
                case "molality":
                    return column.Component + " molality (per kg "
                        + (column.NormalizationComponents.Count == 0
                            ? "unspecified solvent"
                            : string.Join(
                                " + ",
                                column.NormalizationComponents))
                        + "; "
                        + CatalogueDatasetItem.Words(
                            column.CompositionRole ?? "unspecified role")
                        + ")";
                // Definition here resolves to the column's description or, failing that, its name.
                // It is inserted raw, without Words.
                case "distribution_ratio":
                    return "Distribution ratio"
                        + (column.Component == null
                            ? ""
                            : " · " + column.Component)
                        + " ("
                        + Definition(dataset, column)
                        + ")";
                // Unlisted quantities are named by their raw quantity string with underscores
                // replaced by spaces.
                default: name = CatalogueDatasetItem.Words(column.Quantity); break;
            }
            string definition = Definition(dataset, column);
            return name + (definition.Length == 0
                ? ""
                : " (" + CatalogueDatasetItem.Words(definition) + ")");
        }
    }

    /// <summary>
    /// One selectable plot axis across datasets. Each dataset contributes at most one column,
    /// registered through Add. The "source_row" quantity needs no columns and plots each row's
    /// source row number.
    /// </summary>
    sealed class CataloguePlotAxis
    {
        public string Key { get; }
        public string Label { get; }
        public string Quantity { get; }
        public string PlotLabel { get; }
        readonly Dictionary<DatasetId, ExperimentalColumn> columns =
            new Dictionary<DatasetId, ExperimentalColumn>();

        public CataloguePlotAxis(
            string key,
            string quantity,
            string label,
            string plotLabel)
        {
            Key = key;
            Quantity = quantity;
            Label = label;
            PlotLabel = plotLabel;
        }

        /// <summary>
        /// Dictionary.Add throws on a duplicate id, so registering a second column for the same
        /// dataset on one axis fails.
        /// </summary>
        public void Add(DatasetId id, ExperimentalColumn column)
        {
            columns.Add(id, column);
        }

        /// <summary>
        /// A source_row axis applies to every dataset. Any other axis applies only to datasets that
        /// have registered a column.
        /// </summary>
        public bool Includes(DatasetId id)
        {
            return Quantity == "source_row" || columns.ContainsKey(id);
        }

        /// <summary>
        /// Looks the column up by the row's dataset id. Rows from datasets that were never added
        /// give null.
        /// </summary>
        public ExperimentalColumn Column(CatalogueTableRow row)
        {
            ExperimentalColumn column;
            return columns.TryGetValue(row.Item.Summary.Id, out column)
                ? column
                : null;
        }

        /// <summary>
        /// Rows whose dataset has no column for this axis give null. A source_row axis returns the
        /// row number converted to double.
        /// </summary>
        public double? Value(CatalogueTableRow row)
        {
            if (Quantity == "source_row")
            {
                return row.SourceRow;
            }
            ExperimentalColumn column = Column(row);
            return column == null ? null : row.RawRow[column.Name];
        }
    }
}
