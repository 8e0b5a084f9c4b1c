/*
 * Merges the non-identifier columns of several datasets into one shared table and builds plot axes
 * over the same datasets, then picks a default horizontal and vertical axis by quantity priority.
 * BuildTable and Axes both group columns by CatalogueTableColumn.IdentityOf, so matching columns
 * from different datasets become one table column or one axis. The two default-axis methods take
 * the list that Axes returns. Because Axes always appends a "source_row" axis, both defaults have
 * a fallback whenever that list is passed in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.ExperimentalData;

namespace ThermoFAST;

// Binding-independent part of the cross-dataset browser: what is tabular and how data can be plotted.
internal static class ExperimentalCatalogueView
{
    /// <summary>
    /// Works in two passes over the items. The first pass registers one shared column per distinct
    /// identity, in the order first seen. The second pass fills each source row's cells under the
    /// shared keys. For example, two datasets whose temperature columns have the same identity
    /// share column "c0", and each row fills only the cells for its own dataset's columns.
    /// </summary>
    public static List<CatalogueTableColumn> BuildTable(IReadOnlyList<CatalogueDatasetItem> items, out List<CatalogueTableRow> rows)
    {
        var columns = new List<CatalogueTableColumn>();
        var byIdentity = new Dictionary<string, CatalogueTableColumn>();
        foreach (var item in items)
            foreach (var column in item.Dataset.Columns.Where(c => !c.IsIdentifier))
            {
                var identity = CatalogueTableColumn.IdentityOf(item.Dataset, column);
                // When the same identity appears again, it is skipped, so the label always comes
                // from the first item that has that column.
                if (!byIdentity.ContainsKey(identity))
                {
                    // Keys are "c" plus the running count, so they run c0, c1, … without gaps for
                    // a given item order.
                    var shared = new CatalogueTableColumn("c" + columns.Count, identity,
                        CatalogueTableColumn.LabelOf(item.Dataset, column));
                    byIdentity.Add(identity, shared);
                    columns.Add(shared);
                }
            }

        // The dictionary lookup below cannot miss, because the first pass already registered every
        // non-identifier column of every item.
        rows = [];
        foreach (var item in items)
            foreach (var source in item.Dataset.Rows)
            {
                var row = new CatalogueTableRow(item, source);
                // If one dataset has two columns with the same identity, the later column
                // overwrites the earlier one's cell in the row.
                foreach (var column in item.Dataset.Columns.Where(c => !c.IsIdentifier))
                    row.Cells[byIdentity[CatalogueTableColumn.IdentityOf(item.Dataset, column)].Key] =
                        new CatalogueCell(source[column.Name], column);
                rows.Add(row);
            }
        return columns;
    }

    /// <summary>
    /// Returns the first axis that matches in priority order, or null if nothing matches.
    /// "temperature_difference" is considered only when a hydrate or crystal growth velocity axis
    /// is present, so that pairing is only chosen as the horizontal axis for growth data.
    /// </summary>
    public static CataloguePlotAxis DefaultHorizontalAxis(IReadOnlyList<CataloguePlotAxis> axes)
        => axes.FirstOrDefault(a => a.Quantity == "elapsed_time")
         ?? axes.FirstOrDefault(a => a.Quantity == "temperature")
         ?? axes.FirstOrDefault(a => a.Quantity == "formation_temperature")
         ?? axes.FirstOrDefault(a => a.Quantity is "prepared_mass_fraction" or "prepared_molar_concentration")
         ?? axes.FirstOrDefault(a => a.Quantity is "normalized_mole_fraction" or "normalized_volume_fraction")
         ?? (axes.Any(a => a.Quantity is "hydrate_growth_velocity" or "crystal_growth_velocity")
              ? axes.FirstOrDefault(a => a.Quantity == "temperature_difference") : null)
         ?? axes.FirstOrDefault(a => a.Quantity == "source_row");

    /// <summary>
    /// Tries specific measured quantities first, then any axis whose quantity is not in the
    /// excluded list of state variables, bounds, references and deviations. After that it tries the
    /// merged fluid mole fraction of the first solid phase's component, then the last merged fluid
    /// mole fraction, then pressure, and finally the last axis. Because Axes appends "source_row"
    /// last, that axis is the final fallback. The result is null only for an empty list.
    /// </summary>
    public static CataloguePlotAxis DefaultVerticalAxis(IReadOnlyList<CataloguePlotAxis> axes, IReadOnlyList<CatalogueDatasetItem> items)
        => axes.FirstOrDefault(a => a.Quantity == "fugacity_coefficient")
         ?? axes.FirstOrDefault(a => a.Quantity == "water_content_enhancement_factor")
         ?? axes.FirstOrDefault(a => a.Quantity == "relative_pressure_reduction")
         ?? axes.FirstOrDefault(a => a.Quantity == "reynolds_number")
         ?? axes.FirstOrDefault(a => a.Quantity == "spectral_wavenumber")
         ?? axes.FirstOrDefault(a => a.Quantity == "nmr_chemical_shift")
         ?? axes.FirstOrDefault(a => a.Quantity == "spatial_extent")
         ?? axes.FirstOrDefault(a => a.Quantity == "crystal_growth_velocity")
         ?? axes.FirstOrDefault(a => a.Quantity == "relative_change")
         ?? axes.FirstOrDefault(a => a.Quantity == "phase_mole_fraction")
         ?? axes.FirstOrDefault(a => a.Quantity == "phase_mass_fraction")
         ?? axes.FirstOrDefault(a => a.Quantity == "phase_conversion_fraction")
         ?? axes.FirstOrDefault(a => a.Quantity == "hydrate_formation_time")
         ?? axes.FirstOrDefault(a => a.Quantity == "hydrate_decomposition_rate_constant")
         ?? axes.FirstOrDefault(a => a.Quantity == "hydrate_growth_velocity")
         ?? axes.FirstOrDefault(a => a.Quantity == "validation_statistic")
         ?? axes.FirstOrDefault(a => !new[] {"temperature", "pressure", "mole_fraction", "distribution_ratio",
                "source_row", "alternate_temperature", "alternate_pressure", "formation_pressure",
                "formation_temperature", "normalized_mole_fraction", "normalized_volume_fraction", "prepared_mass_fraction",
                "prepared_molar_concentration", "predicted_pressure", "relative_deviation", "pressure_difference",
                "pressure_lower_bound", "pressure_upper_bound", "temperature_lower_bound", "temperature_upper_bound",
                "equilibrium_reference_pressure", "lattice_parameter", "observation_count", "molality", "elapsed_time"}.Contains(a.Quantity))
         ?? axes.FirstOrDefault(a => a.Key == "mole_fraction|fluid|" + items
                .SelectMany(i => i.Summary.Phases).FirstOrDefault(p => p.Kind == "solid")?.Component)
         ?? axes.LastOrDefault(a => a.Key.StartsWith("mole_fraction|fluid|", StringComparison.Ordinal))
         ?? axes.FirstOrDefault(a => a.Quantity == "pressure")
         ?? axes.LastOrDefault();

    /// <summary>
    /// Builds one axis per column identity and records every dataset column feeding it through
    /// axis.Add. Identifier and uncertainty columns are skipped, as are columns with no values and
    /// some quantities whose relation is not "equal". Liquid and vapor mole fractions of binary
    /// SLE/SVE data are merged by component.
    /// </summary>
    public static List<CataloguePlotAxis> Axes(IReadOnlyList<CatalogueDatasetItem> items, IReadOnlyList<CatalogueTableRow> rows)
    {
        var axes = new Dictionary<string, CataloguePlotAxis>();
        // The Count check matters because All returns true on an empty list; without it,
        // fluidMixture would be true for no items.
        bool fluidMixture = items.Count > 0 && items.All(i => CatalogueDatasetItem.IsBinarySleSve(i.Summary));
        // Mixed equilibria give "Liquid / vapor", all-SLE gives "Liquid", and anything else gives
        // "Vapor". For example, one SLE item and one SVE item give "Liquid / vapor".
        string fluidPhase = items.Select(i => i.Equilibrium).Distinct().Count() > 1 ? "Liquid / vapor"
            : items.FirstOrDefault()?.Equilibrium == "SLE" ? "Liquid" : "Vapor";
        foreach (var item in items)
            foreach (var column in item.Dataset.Columns.Where(c => !c.IsIdentifier && !c.IsUncertainty))
            {
                // Purity is plotted only when its relation is "equal", so values given only as
                // bounds stay off the axes.
                if (column.Quantity == "sample_purity" && item.Dataset.Metadata.PurityRelation != "equal") continue;
                // The listed quantities must also have an "equal" value relation; columns with any
                // other relation are left out.
                if ((column.Quantity is "specified_property" or "hydrate_formation_time" or "molar_transition_enthalpy"
                        or "specific_transition_enthalpy" or "transition_heat" or "hydration_number" or "dynamic_viscosity"
                        or "refractive_index" or "solvent_mass_normalized_volume"
                        or "hydrate_growth_velocity" or "phase_conversion_fraction" or "phase_mass_fraction"
                        or "phase_mole_fraction" or "reynolds_number" or "spectral_wavenumber" or "nmr_chemical_shift"
                        or "spatial_extent" or "crystal_growth_velocity" or "relative_change" or "relative_pressure_reduction")
                    && item.Dataset.Metadata.ValueRelation != "equal") continue;
                // Columns whose values are all empty are dropped, so no axis is created without
                // data.
                if (!item.Dataset.Rows.Any(r => r[column.Name].HasValue)) continue;

                string key = CatalogueTableColumn.IdentityOf(item.Dataset, column);
                string label = CatalogueTableColumn.LabelOf(item.Dataset, column);
                // Puts a component's liquid and vapor mole fractions on one shared key. For
                // example, component A's liquid fraction in an SLE dataset and its vapor fraction
                // in an SVE dataset both map to "mole_fraction|fluid|A".
                if (fluidMixture && column.Quantity == "mole_fraction"
                    && item.Summary.Phases.Any(p => p.Id == column.Phase && p.Kind is "liquid" or "vapor"))
                { key = "mole_fraction|fluid|" + column.Component; label = fluidPhase + " " + column.Component + " mole fraction / mol/mol"; }
                // Labels are fixed by the first column seen for a key; later columns only register
                // themselves on the existing axis.
                if (!axes.TryGetValue(key, out var axis))
                {
                    // measuredLabel starts as the general label, and the quantity checks below
                    // replace it. Later assignments win, so "water_content_enhancement_factor" is
                    // first set from its quantity words and then replaced with "Enhancement
                    // factor".
                    string measuredLabel = label;
                    if (column.Quantity == "distribution_ratio")
                        measuredLabel = column.Component + " " + CatalogueDatasetItem.Words(column.Name) + " / " + column.Unit;
                    if (column.Quantity == "unit_cell_volume")
                        measuredLabel = "Unit-cell volume / " + column.Unit;
                    if (column.Quantity is "volume" or "amount_of_substance")
                        measuredLabel = CatalogueDatasetItem.Words(column.Name) + " / " + column.Unit;
                    if (column.Quantity is "mole_fraction_difference" or "relative_deviation"
                        or "pressure_difference" or "validation_statistic")
                        measuredLabel = CatalogueDatasetItem.Words(column.Quantity) + " / " + column.Unit;
                    if (column.Quantity is "gas_water_content" or "model_parameter" or "temperature_difference"
                        or "hydrate_decomposition_rate_constant" or "specified_property"
                        or "hydrate_formation_time" or "hydration_number" or "fugacity" or "cage_occupancy" or "water_activity"
                        or "fugacity_coefficient" or "water_content_enhancement_factor")
                        measuredLabel = CatalogueDatasetItem.Words(column.Quantity) + " / " + column.Unit;
                    if (column.Quantity is "dynamic_viscosity" or "refractive_index")
                        measuredLabel = CatalogueDatasetItem.Words(column.Quantity) + " / " + column.Unit;
                    if (column.Quantity is "molar_transition_enthalpy" or "specific_transition_enthalpy")
                        measuredLabel = "Transition enthalpy / " + column.Unit;
                    if (column.Quantity == "transition_heat")
                        measuredLabel = "Total transition heat / " + column.Unit;
                    if (column.Quantity == "normalized_volume_fraction")
                        measuredLabel = column.Component + " volume fraction / " + column.Unit;
                    if (column.Quantity == "hydrate_growth_velocity")
                        measuredLabel = "Front velocity / (" + column.Unit + ")";
                    if (column.Quantity == "phase_conversion_fraction")
                        measuredLabel = "Conversion of " + column.Component + " / " + column.Unit;
                    if (column.Quantity == "phase_mass_fraction")
                        measuredLabel = "Phase mass fraction / " + column.Unit;
                    if (column.Quantity == "phase_mole_fraction")
                        measuredLabel = "Phase mole fraction / " + column.Unit;
                    if (column.Quantity == "reynolds_number")
                        measuredLabel = "Reynolds number / " + column.Unit;
                    if (column.Quantity == "spectral_wavenumber")
                        measuredLabel = "Spectral wavenumber / " + column.Unit;
                    if (column.Quantity == "nmr_chemical_shift")
                        measuredLabel = "NMR chemical shift / " + column.Unit;
                    if (column.Quantity == "spatial_extent")
                        measuredLabel = "Spatial extent / " + column.Unit;
                    if (column.Quantity == "crystal_growth_velocity")
                        measuredLabel = "Crystal growth velocity / " + column.Unit;
                    if (column.Quantity == "relative_change")
                        measuredLabel = "Relative change / " + column.Unit;
                    if (column.Quantity == "relative_pressure_reduction")
                        measuredLabel = "Relative pressure reduction / " + column.Unit;
                    if (column.Quantity == "water_content_enhancement_factor")
                        measuredLabel = "Enhancement factor / " + column.Unit;
                    if (column.Quantity == "elapsed_time")
                        measuredLabel = "Elapsed time / " + column.Unit;
                    // Lists every normalization component, for example "V/m(A + B) / (unit)".
                    if (column.Quantity == "solvent_mass_normalized_volume")
                        measuredLabel = "V/m(" + string.Join(" + ", column.NormalizationComponents) + ") / (" + column.Unit + ")";
                    if (column.Quantity == "molar_heat_capacity")
                    {
                        // The heat-capacity wording depends on the metadata definition; any other
                        // or missing value falls back to "Molar heat capacity".
                        string definition = item.Dataset.Metadata.HeatCapacityDefinition;
                        string heatCapacity = definition == "constant_pressure" ? "Molar Cp"
                            : definition == "constant_volume" ? "Molar Cv"
                            : definition == "saturation_path" ? "Saturation heat capacity" : "Molar heat capacity";
                        measuredLabel = heatCapacity + " / " + column.Unit;
                    }
                    // The axis quantity is taken from the column that first created the key.
                    axis = new CataloguePlotAxis(key, column.Quantity, label, measuredLabel); axes.Add(key, axis);
                }
                axis.Add(item.Summary.Id, column);
            }
        var result = axes.Values.ToList();
        // Appended after all dataset axes, so it is always the last element of the list.
        result.Add(new CataloguePlotAxis("source_row", "source_row", "Raw row", "Raw row"));
        return result;
    }
}
