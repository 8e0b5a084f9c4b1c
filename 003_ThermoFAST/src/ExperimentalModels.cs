/*
 * Compares model predictions with measurements using a private TFCalculator, which starts from
 * copies of the user's component, ideal-heat-capacity, interaction-parameter and Helmholtz binary
 * overrides. Each public comparison first loads a feed through SetFeed. SetFeed rebuilds the
 * mixture only when the components or the solids flag change, and otherwise only sends new
 * weights. The static phase, property and fugacity helpers take no model argument and read
 * whatever feed was set last, so they must run after SetFeed succeeds. Failures become null model
 * values with an explanatory Note on the returned ModelComparison, rather than exceptions.
 */
namespace ThermoFAST;

using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.ExperimentalData;
using ThermoFAST.Flash;
using ThermoFAST.ModelSources;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;

/// <summary>An isolated model session which uses a copy of the displayed model settings.</summary>
internal sealed class ExperimentalModelComparison
{
    /// <summary>
    /// Private calculator on the same host as the displayed settings; every feed and DLL query in
    /// this class goes through it or through the static subroutines that act on its loaded feed.
    /// </summary>
    private readonly TFCalculator model;
    /// <summary>
    /// Kept so each mixture rebuild can copy the user's current model selection and check whether
    /// automatic selection was on.
    /// </summary>
    private readonly TFCalculator settings;
    /// <summary>
    /// Cache key for the loaded mixture; null means the next SetFeed must rebuild from scratch.
    /// </summary>
    private string[]? currentComponents;
    private bool currentSolids;
    /// <summary>
    /// Weights last sent, compared element by element so that an unchanged composition skips any
    /// DLL call.
    /// </summary>
    private double[]? previousWeights;
    /// <summary>
    /// Kelvin label for solid-boundary rows; hydrate rows build their own label from the display
    /// unit instead.
    /// </summary>
    private const string Temperature = "temperature / K";
    private const string Pressure = "pressure / MPa";

    /// <summary>
    /// Integer property codes passed to the DLL property and component routines.
    /// </summary>
    private static class AttributeIds
    {
        public const int MoleFraction = 1;
        public const int Fugacity = 3;
        public const int Density = 5;
        public const int TriplePointTemperature = 7;
        public const int TriplePointPressure = 8;
        public const int Entropy = 9;
        public const int IsochoricHeatCapacity = 15;
        public const int IsobaricHeatCapacity = 16;
        public const int SoundVelocity = 17;
        public const int ThermalExpansionCoefficient = 22;
        public const int SublimationPressure = 34;
    }

    public ExperimentalModelComparison(TFCalculator settings)
    {
        this.settings = settings;
        // The private calculator gets no components here; SetFeed adds them later, after these
        // overrides are in place.
        model = new TFCalculator(settings.Host);
        var sourceMixture = settings.UserMixture;
        var targetMixture = model.UserMixture;
        foreach (var item in sourceMixture.ComponentPropertyOverrides)
            targetMixture.ComponentPropertyOverrides[item.Key] = item.Value;
        foreach (var item in sourceMixture.ComponentFlagOverrides)
            targetMixture.ComponentFlagOverrides[item.Key] = item.Value;
        foreach (var item in sourceMixture.IdealHeatCapacityOverrides)
            targetMixture.IdealHeatCapacityOverrides[item.Key] = item.Value;
        // Interaction-parameter tables are copied entry by entry, and each value is constructed
        // anew for the target.
        Copy(sourceMixture.CubicBipSfe, targetMixture.CubicBipSfe);
        Copy(sourceMixture.CubicBipVle, targetMixture.CubicBipVle);
        Copy(sourceMixture.CpaBip, targetMixture.CpaBip);
        Copy(sourceMixture.QccBipK, targetMixture.QccBipK);
        Copy(sourceMixture.QccBipL, targetMixture.QccBipL);
        foreach (var item in sourceMixture.HelmholtzBinary.Overrides)
            targetMixture.HelmholtzBinary.Overrides[item.Key] = new(item.Value);
    }

    /// <summary>
    /// Only the Overrides dictionary is transferred; an entry already in the target with the same
    /// key is replaced.
    /// </summary>
    private static void Copy(ThermoFAST.Bip.BipTable source, ThermoFAST.Bip.BipTable target)
    {
        foreach (var item in source.Overrides)
            target.Overrides[item.Key] = new(item.Value);
    }

    internal static bool Finite(double value) => !double.IsNaN(value) && !double.IsInfinity(value);
    /// <summary>
    /// False for null, NaN, either infinity, zero and negatives, so callers may take logarithms or
    /// ratios of anything that passes.
    /// </summary>
    private static bool Positive(double? value) => value is not null && Finite(value.Value) && value > 0;
    /// <summary>
    /// NaN fails both comparisons, so a missing or undefined fraction is rejected as well as
    /// anything outside [0, 1].
    /// </summary>
    private static bool Fraction(double? value) => value is not null && value >= 0 && value <= 1;

    /// <summary>
    /// Returns null on success or a message. A full rebuild happens when the component list, its
    /// order or the solids flag differs from the cached one. Otherwise only changed weights are
    /// sent.
    /// </summary>
    private string? SetFeed(IReadOnlyList<string> names, double[] weights, bool solids)
    {
        // Messages are cleared on every call, so any messages present afterwards come from this
        // feed and the query that follows it.
        model.Messages.Clear();
        if (currentComponents is null || currentSolids != solids || !currentComponents.SequenceEqual(names))
        {
            // The cache is invalidated before rebuilding, so an early return below forces a full
            // rebuild next time.
            currentComponents = null;
            previousWeights = null;
            model.UserMixture.ClearComponents();
            for (int i = 0; i < names.Count; i++)
            {
                var component = BuiltinComponent.FromName(names[i]);
                if (component is null)
                {
                    var synonyms = BuiltinComponent.FromSynonym(names[i]);
                    // A synonym is accepted only when it resolves to exactly one built-in
                    // component; ambiguous synonyms fall through to the error.
                    if (synonyms is not null && synonyms.Count == 1) component = synonyms[0];
                }
                if (component is null) return "Component unavailable in ThermoFAST: " + names[i];
                model.UserMixture.AddComponent(component, weights[i], solids);
            }
            // A count differing from the requested names is rejected before CompleteAdding,
            // because weights are later matched to components by position.
            if (model.UserMixture.Count != names.Count) return "Incompatible model components.";
            model.UserMixture.CompleteAdding();
            model.UserModels.AutomaticModelSelection = settings.UserModels.AutomaticModelSelection;
            model.UserModels.CopyFrom(settings.UserModels);
            // Also fails when the copy ends up with automatic selection switched on although the
            // user had it off, which means the chosen models could not be kept.
            if (!model.TrySetDllUserFeed(false) ||
                (!settings.UserModels.AutomaticModelSelection && model.UserModels.AutomaticModelSelection))
                return "Selected models unavailable for this system.";
            currentComponents = names.ToArray();
            currentSolids = solids;
            previousWeights = weights;
        }
        else if (!previousWeights!.SequenceEqual(weights))
        {
            // Reorders weights into the DLL's component order using each item's 1-based DllIndex.
            // For example, an item with DllIndex 2 at position 0 puts weights[0] into
            // dllWeights[1].
            double[] dllWeights = new double[weights.Length];
            for (int i = 0; i < weights.Length; i++)
                dllWeights[model.UserMixture.Items[i].DllIndex - 1] = weights[i];
            if (!Wrapper.SetFeedWeights(dllWeights.Length, dllWeights, model.Messages))
            {
                currentComponents = null;  // the DLL feed is no longer trustworthy
                return "The model could not set the row composition.";
            }
            previousWeights = weights;
        }
        return null;
    }

    private string? SetFeed(IReadOnlyList<string> names, double? first, bool solids)
    {
        // A single component always gets weight 1 and ignores first. For a binary, first = 0.3
        // gives [0.3, 0.7].
        if (names.Count == 1) return SetFeed(names, [1], solids);
        if (names.Count != 2 || !Fraction(first)) return "The required binary mole fraction is unavailable.";
        return SetFeed(names, [first!.Value, 1 - first.Value], solids);
    }

    /// <summary>
    /// Returns the model hydrate formation temperature at the measured pressure, converted to the
    /// display unit, beside the measured temperature.
    /// </summary>
    public ModelComparison Hydrate(
        string[] guests, double first, double second, double water,
        double pressureMPa, double measuredTemperature, Unit displayUnit)
    {
        string temperature = "temperature / " + displayUnit;
        var result = new ModelComparison(guests.Length == 2
            ? "Hydrate formation at the measured pressure, using measured guest mole fractions."
            : "Hydrate formation at the measured pressure.");
        // With two guests, their fractions are taken relative to the guest mixture, so they must
        // sum to one within 1e-6. For example, 0.6 and 0.4 pass, while 0.6 and 0.5 fail.
        if (guests.Length == 2 && (!Fraction(first) || !Fraction(second) || Math.Abs(first + second - 1) > 1e-6))
        {
            result.Note = "Both measured guest mole fractions are required and must sum to one.";
            result.Cells.Add(temperature, new() { Value = double.NaN });
            return result;
        }
        double? modelTemperature = null;
        if (!Positive(pressureMPa))
            result.Note = "A positive measured pressure is required.";
        else if (guests.Contains("Water"))
            result.Note = "A hydrate guest distinct from water is required.";
        else
        {
            // Guest fractions are scaled into the non-water part. With water 0.9, first 0.6 and
            // second 0.4, the feed is [0.06, 0.04, 0.9], with water always last.
            double[] weights = guests.Length == 1
                ? [1 - water, water]
                : [(1 - water) * first, (1 - water) * second, water];
            string? error = SetFeed([.. guests, "Water"], weights, false);
            if (error is not null)
                result.Note = error;
            else if (Wrapper.FindHydrateFormationTemperature(
                pressureMPa, out double lower, out double upper, out int transitions, model.Messages)
                && Positive(lower) && Positive(upper))
                modelTemperature = Unit.Convert((lower + upper) / 2, Unit.Kelvin, displayUnit);
            else
                result.Note = "The model did not locate a hydrate boundary.";
        }
        return result.Add(temperature, modelTemperature, measuredTemperature);
    }

    /// <summary>
    /// Dispatches a catalogue row by dataset type: phase boundaries go to the vapour–liquid or
    /// solid solvers, and single properties are evaluated at the row's measured state.
    /// </summary>
    public ModelComparison Catalogue(ExperimentalDataset dataset, ExperimentalRow row)
    {
        // A column absent from the dataset yields null rather than a row lookup, so missing inputs
        // flow through as unavailable.
        double? Value(string name) => dataset.Columns.Any(column => column.Name == name) ? row[name] : null;
        var m = dataset.Metadata;
        double? temperature = Value("temperature"), pressure = Value("pressure"), componentZ = Value("z1");
        bool pure = m.Components.Count == 1;
        if (m.Type == ExperimentalDatasetType.PhaseBoundary)
        {
            var phases = m.Phases.Select(s => s.Kind).ToList();
            if (!phases.Contains("solid"))
                return VapourLiquid(m, temperature, pressure, Value("x1"), Value("y1"));
            // Any phase list containing solid is classified as SLVE with both liquid and vapor, as
            // SLE with liquid only, and otherwise as SVE.
            string kind = phases.Contains("liquid") && phases.Contains("vapor") ? "SLVE"
                : phases.Contains("liquid") ? "SLE" : "SVE";
            return SolidBoundary(m.Components, kind, temperature, pressure, componentZ,
                Value("x1"), Value("y1"));
        }
        string attributeName;
        string label;
        int attribute;
        switch (m.Type)
        {
            case ExperimentalDatasetType.Density:
                attributeName = "density";
                label = "density / kg/m³";
                attribute = AttributeIds.Density;
                break;
            case ExperimentalDatasetType.SoundSpeed:
                attributeName = "sound_speed";
                label = "sound speed / m/s";
                attribute = AttributeIds.SoundVelocity;
                break;
            case ExperimentalDatasetType.HeatCapacity:
                attributeName = "heat_capacity";
                label = "heat capacity / J/(mol·K)";
                // Heat capacity is isochoric only for the constant_volume definition; every other
                // definition, including saturation_path, selects the isobaric code.
                attribute = m.HeatCapacityDefinition == "constant_volume"
                    ? AttributeIds.IsochoricHeatCapacity : AttributeIds.IsobaricHeatCapacity;
                break;
            case ExperimentalDatasetType.Expansivity:
                attributeName = "expansivity";
                label = "volumetric expansivity / K⁻¹";
                attribute = AttributeIds.ThermalExpansionCoefficient;
                break;
            default:
                return new ModelComparison("No comparison for this catalogue property.");
        }
        var result = new ModelComparison("At the measured temperature, pressure and composition.");
        bool solid = m.Phase == "solid";
        bool saturation = m.HeatCapacityDefinition == "saturation_path";
        double? value = null;
        // Saturation-path heat capacity needs no measured pressure, because the pressure comes
        // from the model sublimation curve.
        if (!Positive(temperature) || (!saturation && !Positive(pressure))) result.Note = "Measured temperature and pressure are required.";
        else if (solid && !pure) result.Note = "The solid model requires a pure solid identity.";
        else
        {
            string? error = SetFeed(m.Components, componentZ, solid);
            if (error is not null) result.Note = error;
            else if (saturation)
            {
                // Only a pure solid gets a saturation value; any other saturation-path case stays
                // null and receives the unavailable note.
                value = solid && pure ? SaturationHeatCapacity(temperature!.Value) : null;
                result.Note = value is null ? "Solid saturation pressure or entropy unavailable for this model." : "Heat capacity along the model solid–vapour saturation curve.";
            }
            else
            {
                // The property is read from phase 1 only after PropertyPhase reports exactly one
                // usable phase.
                int phase = PropertyPhase(solid, m.Phase, pressure!.Value, temperature!.Value);
                value = phase > 0 ? PhaseValue(attribute, phase) : null;
                if (phase > 0 && value is null && m.Type == ExperimentalDatasetType.Expansivity)
                {
                    // Central-difference step: at 250 K it is 0.0025 K, so densities are taken at
                    // 249.9975 K and 250.0025 K.
                    const double relative = 1e-5;
                    double step = temperature.Value * relative;
                    double? low = SolidDensity(pressure.Value, temperature.Value - step);
                    double? high = SolidDensity(pressure.Value, temperature.Value + step);
                    if (Positive(low) && Positive(high))
                    {
                        // Expansivity is −d ln ρ/dT, so ln(ρ_low/ρ_high) over the 2·step span
                        // gives a positive value when density falls with temperature.
                        value = Math.Log(low!.Value / high!.Value) / (2 * step);
                        result.Note = "From the temperature dependence of model solid density at fixed pressure.";
                    }
                }
                if (!solid && m.Phase == "unspecified")
                    result.Note = "Homogeneous fluid root of lowest Gibbs energy (experimental phase unspecified).";
                // This note overwrites any earlier one whenever no value was obtained.
                if (value is null)
                    result.Note = "The model could not evaluate this property in the required phase.";
            }
        }
        return result.Add(label, value, Value(attributeName));
    }

    /// <summary>
    /// Sets the DLL phase state at (p, t) and returns 1 when exactly one usable phase results,
    /// otherwise 0. The phase label matters only for fluids.
    /// </summary>
    private static int PropertyPhase(bool solid, string phase, double p, double t)
    {
        int error = 0;
        int count = 0;
        if (solid)
        {
            // For solids, the routine reports how many solid phases it set, and only a count of
            // exactly one is accepted.
            Subroutine.tf_set_solid_phases_c(ref p, ref t, ref count, ref error);
        }
        else
        {
            // Liquid maps to type 2, vapor to 1, and anything else to 0, which leaves the root
            // choice to the routine.
            int type = phase == "liquid" ? 2 : phase == "vapor" ? 1 : 0;
            Subroutine.tf_set_fluid_phase_c(ref p, ref t, ref type, ref error);
            count = 1;
            // When a specific fluid phase was requested, the flag for phase 1 is checked using the
            // other numbering (1 for liquid, 2 for vapour), so a root of the wrong kind returns 0.
            if (error == 0 && type != 0 && !Wrapper.GetPhaseFlag(type == 1 ? 2 : 1, 1))
                return 0;
        }
        return error == 0 && count == 1 ? 1 : 0;
    }

    /// <summary>
    /// Reads one molar-basis property of the given phase, density on the mass basis (kg/m³, as the
    /// datasets give it); a nonzero return code or a non-finite value gives null.
    /// </summary>
    private static double? PhaseValue(int attribute, int phase = 1)
    {
        int basis = attribute == AttributeIds.Density ? UnitBasis.Mass.Id : UnitBasis.Molar.Id;
        int code = 0;
        double value = double.NaN;
        Subroutine.tf_get_phase_property_c(ref attribute, ref phase, ref basis, ref value, ref code);
        return code == 0 && Finite(value) ? value : null;
    }

    private static double? SolidDensity(double p, double t) =>
        PropertyPhase(true, "solid", p, t) == 1 ? PhaseValue(AttributeIds.Density) : null;

    /// <summary>
    /// Both the solid and fluid calls pass "vapor"; the solid branch of PropertyPhase ignores the
    /// label. Only a positive fugacity is returned, so the logarithms taken by the caller are
    /// defined.
    /// </summary>
    private static double? PureFugacity(bool solid, double p, double t)
    {
        if (PropertyPhase(solid, "vapor", p, t) == 0) return null;
        int output = AttributeIds.Fugacity;
        int components = 1;
        int phase = 1;
        int basis = UnitBasis.Molar.Id;
        int code = 0;
        var values = new double[1];
        Subroutine.tf_get_phase_property_vector_c(
            ref output, ref components, ref phase, ref basis, values, ref code);
        return code == 0 && Positive(values[0]) ? values[0] : null;
    }

    /// <summary>
    /// Difference of log fugacities of the pure solid and vapour at (p, t); null if either phase
    /// cannot be set.
    /// </summary>
    private static double? SolidVapourDifference(double p, double t)
    {
        double? solid = PureFugacity(true, p, t);
        double? vapour = PureFugacity(false, p, t);
        return solid is null || vapour is null
            ? null : Math.Log(solid.Value) - Math.Log(vapour.Value);
    }

    /// <summary>
    /// Finds the pure-component sublimation pressure below the triple-point temperature. A model
    /// value below the triple pressure is used directly; otherwise a root of the fugacity
    /// difference is searched for.
    /// </summary>
    private static double? SublimationPressure(double t)
    {
        double tripleTemperature = Wrapper.GetComponentProperty(AttributeIds.TriplePointTemperature, 1);
        double pTripleSolid = Wrapper.GetComponentProperty(AttributeIds.TriplePointPressure, 1);
        if (!(t > 0) || !(t < tripleTemperature) || !Positive(pTripleSolid)
            || PropertyPhase(true, "solid", pTripleSolid, t) == 0) return null;

        // The direct value is read from the solid phase just set at the triple pressure.
        double? subcooled = PhaseValue(AttributeIds.SublimationPressure);
        if (Positive(subcooled) && subcooled < pTripleSolid) return subcooled;

        // low holds the higher pressure of each trial pair. Each attempt tries a pressure ten
        // times lower, down to 1e-16 of the triple pressure after 16 attempts.
        double low = pTripleSolid;
        double? lowValue = SolidVapourDifference(low, t);
        for (int attempt = 0; attempt < 16; attempt++)
        {
            double high = low * 0.1;
            double? highValue = SolidVapourDifference(high, t);
            // A bracket needs a difference ≤ 0 at the higher pressure and ≥ 0 at the lower one; a
            // null on either side never matches and moves the search down.
            if (lowValue <= 0 && highValue >= 0)
            {
                for (int i = 0; i < 40; i++)
                {
                    // The geometric mean bisects in log pressure. Forty halvings shrink a tenfold
                    // bracket to a ratio of 10^(1/2^40), which is effectively exact.
                    double middle = Math.Sqrt(high * low);
                    double? middleValue = SolidVapourDifference(middle, t);
                    if (middleValue is null) return null;
                    if (middleValue > 0) high = middle; else low = middle;
                }
                return Math.Sqrt(high * low);
            }
            low = high;
            lowValue = highValue;
        }
        return null;
    }

    /// <summary>
    /// Entropy of the solid at its model sublimation pressure, so that each temperature is
    /// evaluated on the saturation curve.
    /// </summary>
    private static double? SaturationEntropy(double t)
    {
        var p = SublimationPressure(t);
        return p is null || PropertyPhase(true, "solid", p.Value, t) != 1
            ? null : PhaseValue(AttributeIds.Entropy);
    }

    private static double? SaturationHeatCapacity(double t)
    {
        // Saturation heat capacity is T·dS/dT along the curve, by central difference with step
        // T·1e-5. For example, at 200 K the step is 0.002 K.
        double step = t * 1e-5;
        var low = SaturationEntropy(t - step);
        var high = SaturationEntropy(t + step);
        // Nullable subtraction is null if either entropy is missing, which propagates to a null
        // heat capacity.
        var derivative = high - low is { } difference ? t * difference : (double?)null;
        return derivative is null ? null : derivative.Value / (2 * step);
    }

    /// <summary>
    /// Compares the model bubble or dew pressure with the measured one. For binaries that report
    /// the coexisting phase composition, it also compares that phase's first-component mole
    /// fraction from a PT flash.
    /// </summary>
    private ModelComparison VapourLiquid(
        DatasetMetadata m, double? t, double? p, double? x, double? y)
    {
        // Treated as a dew point when labelled dew_point, or when a binary row reports only a
        // vapour composition.
        bool dew = m.Boundary == "dew_point" || (m.Components.Count == 2 && x is null && y is not null);
        var result = new ModelComparison(dew
            ? "Dew pressure at the measured temperature and vapour composition."
            : "Bubble pressure at the measured temperature and liquid composition.");
        // The feed composition is the measured vapour composition for dew points and the liquid
        // composition for bubble points.
        string? error = SetFeed(m.Components, dew ? y : x, false);
        double? modelPressure = null;
        if (!Positive(t)) result.Note = "Measured temperature is required.";
        else if (error is not null) result.Note = error;
        else
        {
            int ierr = 0;
            double temperature = t!.Value, lower = double.NaN, upper = double.NaN;
            var initial = new int[16];
            if (dew) Subroutine.tf_find_dew_p_c(ref temperature, ref lower, ref upper, initial, ref ierr);
            else Subroutine.tf_find_bubble_p_c(ref temperature, ref lower, ref upper, initial, ref ierr);
            if (ierr == 0 && Positive(lower) && Positive(upper))
            {
                // The model pressure is the midpoint of the bracket found by the DLL.
                modelPressure = (lower + upper) / 2;
                if (m.Components.Count == 2 && (dew ? x : y) is not null)
                {
                    double? companion = null;
                    int phaseCount = 0;
                    // The flash is run at the upper bracket end for dew points and at the lower
                    // end for bubble points. A companion is read only when it yields two phases.
                    if (Wrapper.Flash(CalculationType.FlashPT.Id, dew ? upper : lower, temperature,
                        out phaseCount, model.Messages) && phaseCount == 2)
                        for (int phase = 1; phase <= phaseCount; phase++)
                        {
                            // Phases not flagged as the coexisting kind (liquid for dew, vapour
                            // for bubble) are skipped.
                            if (!Wrapper.GetPhaseFlag(dew ? 1 : 2, phase)) continue;
                            int composition = AttributeIds.MoleFraction;
                            int count = 2;
                            int item = phase;
                            int basis = UnitBasis.Molar.Id;
                            double[] values = new double[count];
                            Subroutine.tf_get_phase_property_vector_c(
                                ref composition, ref count, ref item, ref basis, values, ref ierr);
                            // Values come in DLL component order, so the first listed component is
                            // located through its DllIndex.
                            double moleFraction = values[model.UserMixture.Items[0].DllIndex - 1];
                            if (ierr == 0 && Fraction(moleFraction)) companion = moleFraction;
                        }
                    result.Add((dew ? "liquid" : "vapour") + " mole fraction of " + m.Components[0],
                        companion, dew ? x : y);
                    result.Note += companion is null
                        ? " Coexisting composition unavailable at the model pressure."
                        : " Coexisting composition at the model pressure.";
                }
            }
            else result.Note = "The model did not locate the requested vapour–liquid boundary.";
        }
        return result.Add(Pressure, modelPressure, p);
    }

    /// <summary>
    /// Compares a solid transition from the model with the measurement. Pure SLVE uses triple-point
    /// parameters, and pure SVE uses the sublimation pressure where available. All other cases pick
    /// the matching transition temperature nearest the measured one at the measured pressure.
    /// </summary>
    private ModelComparison SolidBoundary(
        IReadOnlyList<string> components, string kind, double? t, double? p, double? z,
        double? x, double? y)
    {
        bool pure = components.Count == 1;
        var result = new ModelComparison(kind + " transition at the measured pressure.");
        bool needsInvariantEstimate = !pure && z is null;
        // Without an overall composition z, a mixture is estimated from the fluid data: the x–y
        // midpoint for SLVE (x = 0.2 and y = 0.6 give 0.4), or whichever one exists; x for SLE;
        // and y for SVE.
        double? mixtureEstimate = needsInvariantEstimate
            ? kind == "SLVE" ? x is not null && y is not null ? (x + y) / 2 : x ?? y
            : kind == "SLE" ? x : y
            : z;
        string? error = SetFeed(components, mixtureEstimate, true);
        if (error is not null)
        {
            result.Note = error;
            return result.Add(Temperature, null, t);
        }
        if (pure && kind == "SLVE")
        {
            result.Note = "Pure-component triple-point parameters of the active model.";
            double triple = Wrapper.GetComponentProperty(AttributeIds.TriplePointTemperature, 1);
            double tripleSolid = Wrapper.GetComponentProperty(AttributeIds.TriplePointPressure, 1);
            return result.Add(Temperature, Positive(triple) ? triple : null, t)
                .Add(Pressure, Positive(tripleSolid) ? tripleSolid : null, p);
        }
        // Falls through to the transition search when the sublimation pressure cannot be found.
        if (pure && kind == "SVE" && Positive(t))
        {
            var sublimation = SublimationPressure(t!.Value);
            if (sublimation is not null)
            {
                result.Note = "Model sublimation pressure at the measured temperature.";
                return result.Add(Pressure, sublimation, p);
            }
        }
        double? modelTemperature = null;
        int count = 0;
        if (!Positive(p)) result.Note = "Measured pressure is required to locate the solid transition.";
        else if (Wrapper.FindSolidTransitions(p!.Value, out count, out _, model.Messages))
        {
            for (int index = 1; index <= count; index++)
            {
                int item = index;
                int status = 0;
                double temperature = double.NaN;
                var lower = new double[3];
                var upper = new double[3];
                var beforeBuffer = new byte[64];
                var afterBuffer = new byte[256];
                Subroutine.tf_get_solid_transition_info_c(
                    ref item, ref temperature, lower, upper, beforeBuffer, afterBuffer, ref status);
                if (status != 0 || !Positive(temperature)) continue;
                // The transition text is split on " to ", and the first word of each side is kept.
                // For example, "Solid to Liquid" gives masks 4 and 1, whose union 5 matches SLE.
                string transition = Dll.Utility.AsciiByteArrayToString(beforeBuffer);
                var labels = transition.Split(
                    [" to "], StringSplitOptions.None).Select(s => s.Split(' ')[0]).ToArray();
                if (labels.Length != 2 || labels[0] == labels[1]) continue;
                int first = PhaseMask(labels[0]);
                int second = PhaseMask(labels[1]);
                // With an estimated feed and a non-SLVE kind, transitions where both sides contain
                // solid (bit 4) are dropped. If t is missing, GetValueOrDefault gives 0, so the
                // lowest temperature wins.
                if (first != 0 && second != 0 && (first | second) == PhaseMask(kind)
                    && (!needsInvariantEstimate || kind == "SLVE" || (first & second & 4) == 0)
                    && (modelTemperature is null || Math.Abs(temperature - t.GetValueOrDefault()) < Math.Abs(modelTemperature.Value - t.GetValueOrDefault())))
                    modelTemperature = temperature;
            }
            result.Note = modelTemperature is null
                ? $"No matching {kind} transition at this pressure."
                : $"Matching {kind} boundary nearest the measured temperature.";
            if (needsInvariantEstimate && kind == "SLVE")
                result.Note += " Used the reported fluid composition" + (x is not null && y is not null ? " midpoint" : "") + " to locate the invariant.";
        }
        else result.Note = "The model could not locate a solid transition.";
        return result.Add(Temperature, modelTemperature, t);
    }

    /// <summary>
    /// Bit 1 marks liquid, bit 2 vapour and bit 4 solid, so combined labels are unions; unknown
    /// labels give 0 and are never matched.
    /// </summary>
    private static int PhaseMask(string label) => label switch
    {
        "Liquid" => 1,
        "Vapour" => 2,
        "VLE" => 3,
        "Solid" => 4,
        "SLE" => 5,
        "SVE" => 6,
        "SLVE" => 7,
        _ => 0
    };
}

/// <summary>A hydrate measurement with its source label.</summary>
internal sealed class HydrateTableRow : ComparisonTableRow
{
    public HydrateData Measurement { get; }
    /// <summary>
    /// Measurement must be assigned first, because DataSource, used below, reads through it.
    /// </summary>
    public HydrateTableRow(HydrateData measurement)
    {
        Measurement = measurement;
        string? label = SourceCatalogue.Find(DataSource)?.JessId;
        // Uses the catalogue JessId when it is non-blank, otherwise "Details" when a reference
        // exists for the source, and "-" when neither applies.
        SourceLabel = !string.IsNullOrWhiteSpace(label) ? label!
            : HydrateDataCatalogue.DataSourceReference(DataSource) is not null ? "Details" : "-";
    }
    public string DataSource => Measurement.DataSource;
    public string SourceLabel { get; }
    public double Temperature => Measurement.Temperature;
    public double Pressure => Measurement.Pressure;
    public double Composition1 => Measurement.Composition1;
    public double Composition2 => Measurement.Composition2;
}
