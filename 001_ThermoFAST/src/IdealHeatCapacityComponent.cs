/*
 * Builds an editable copy of one mixture component's ideal-gas heat-capacity settings from its
 * resolved attribute snapshot, and turns the edits back into an override that is written into the
 * native engine. The constructor reads the selected model (parameter 5) and two packed vectors
 * (reference, attribute 2; GERG, attribute 3) into row collections. Typed reference terms are also
 * grouped into logarithmic, power and Planck–Einstein lists whose combined size is capped at
 * MaxReferenceTerms. ResizeReferenceTerms rebuilds the flat list from those groups,
 * ReferenceValues packs it back, and GetOverride compares the result with the loaded vectors.
 * Apply then writes the vectors first and the model choice last.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.Mixture;

namespace ThermoFAST;

/// <summary>
/// Editable ideal-gas heat-capacity correlation for one component in an open Mixture.
/// </summary>
public sealed class IdealHeatCapacityComponent
{
    /// <summary>
    /// Vectors exactly as loaded; GetOverride compares the edited tables against them to decide
    /// whether to pass the inherited data through.
    /// </summary>
    private readonly double[] originalReference;
    private readonly double[] originalGerg;
    private readonly IdealHeatCapacityOverride? previous;
    /// <summary>
    /// Set only by SelectModel; it makes GetOverride emit the current Model and makes Selection
    /// read "User selected".
    /// </summary>
    private bool selectionChanged;
    public const int MaxReferenceTerms = 15;
    /// <summary>
    /// Layout is two constants (gas constant, reducing temperature) followed by one triple of type,
    /// coefficient and exponent per term: 2 + 3 * 15 = 47 values.
    /// </summary>
    private const int ReferenceParameterCount = 2 + 3 * MaxReferenceTerms;
    /// <summary>
    /// Three constants, then seven n values and seven v values, 17 in all.
    /// </summary>
    private const int GergParameterCount = 3 + 7 + 7;
    public string Component { get; }
    public int DllIndex { get; }
    public List<ThermoFAST.ModelSources.ModelSource> Sources { get; } = [];
    public IdealHeatCapacityModel Model { get; private set; }
    public ObservableCollection<IdealHeatCapacityValue> ReferenceConstants { get; } = new NativeObservableCollection<IdealHeatCapacityValue>();
    public ObservableCollection<IdealReferenceTerm> ReferenceTerms { get; } = new NativeObservableCollection<IdealReferenceTerm>();
    public ObservableCollection<IdealHeatCapacityValue> GergParameters { get; } = new NativeObservableCollection<IdealHeatCapacityValue>();
    public ObservableCollection<IdealGergTerm> GergTerms { get; } = new NativeObservableCollection<IdealGergTerm>();
    public string ModelName => Model == IdealHeatCapacityModel.Reference
        ? "Pure Reference Helmholtz" : Model == IdealHeatCapacityModel.Gerg
        ? "GERG Hyperbolic" : "Temperature Polynomial";
    public string Selection => previous?.Model.HasValue == true || selectionChanged
        ? "User selected" : "Automatic";
    /// <summary>
    /// The first three rows are the constants; the remaining fourteen are the n and v coefficients.
    /// </summary>
    public IEnumerable<IdealHeatCapacityValue> GergConstants => GergParameters.Take(3);
    public ObservableCollection<IdealReferenceTerm> LogarithmicTerms { get; } = new NativeObservableCollection<IdealReferenceTerm>();
    public ObservableCollection<IdealReferenceTerm> PowerTerms { get; } = new NativeObservableCollection<IdealReferenceTerm>();
    public ObservableCollection<IdealReferenceTerm> PlanckEinsteinTerms { get; } = new NativeObservableCollection<IdealReferenceTerm>();

    public IdealHeatCapacityComponent(MixtureComponent component, IdealHeatCapacityOverride? previousOverride)
    {
        Component = component.Alias; DllIndex = component.DllIndex;
        // Clone the inherited override so the original object stays unchanged while the user
        // selects categories or edits rows.
        previous = previousOverride is null ? null : new IdealHeatCapacityOverride {
            Model = previousOverride.Model,
            Polynomial = previousOverride.Polynomial?.ToArray(),
            Reference = previousOverride.Reference?.ToArray(), Gerg = previousOverride.Gerg?.ToArray()
        };
        // Throws when the component has no resolved snapshot, so the mixture must be prepared
        // before the editor opens.
        var snapshot = component.ResolvedAttributes
            ?? throw new InvalidOperationException("Prepare the mixture before editing heat capacity attributes.");
        Model = (IdealHeatCapacityModel)snapshot.GetParameter(5);
        originalReference = snapshot.GetVector(2); originalGerg = snapshot.GetVector(3);
        ReferenceConstants.Add(new() { Parameter = "Gas constant [J/mol/K]", Value = originalReference[0] });
        ReferenceConstants.Add(new() { Parameter = "Reducing temperature [K]", Value = originalReference[1] });
        // Term i occupies offsets 2 + 3i to 4 + 3i; for the first term (i = 0) the type is at 2,
        // the coefficient at 3 and the exponent at 4. The type is stored as a double and cast
        // through int.
        for (var i = 0; i < MaxReferenceTerms; i++)
            ReferenceTerms.Add(new() { Index = i + 1, Type = (IdealReferenceTermType)(int)originalReference[2 + 3 * i],
                Coefficient = originalReference[3 + 3 * i], Exponent = originalReference[4 + 3 * i] });
        var names = new[] { "EOS gas constant [J/mol/K]", "Reducing temperature [K]", "Ideal gas constant [J/mol/K]" };
        // Indexes 0–2 take the constant names, 3–9 become n1–n7 and 10–16 become v1–v7; for
        // example, i = 10 gives "v1".
        for (var i = 0; i < GergParameterCount; i++)
            GergParameters.Add(new() {
                Parameter = i < 3 ? names[i] : i < 10 ? $"n{i - 2}" : $"v{i - 9}",
                Value = originalGerg[i]
            });
        for (var i = 1; i <= 7; i++)
            GergTerms.Add(new(i, GergParameters));
        // Group the loaded terms by type, keeping their order.
        foreach (var term in ReferenceTerms.Where(t => t.Type != IdealReferenceTermType.Unused))
            GetReferenceTerms(term.Type).Add(term);
        // Numbers run consecutively across logarithmic, then power, then Planck–Einstein terms, so
        // a row's number can differ from its loaded slot.
        RenumberReferenceTerms();
    }

    void RenumberReferenceTerms()
    {
        var i = 1;
        foreach (var term in LogarithmicTerms.Concat(PowerTerms).Concat(PlanckEinsteinTerms))
            term.Index = i++;
    }

    public ObservableCollection<IdealReferenceTerm> GetReferenceTerms(IdealReferenceTermType type)
        => type switch {
            IdealReferenceTermType.Logarithmic => LogarithmicTerms,
            IdealReferenceTermType.Power => PowerTerms,
            IdealReferenceTermType.PlanckEinstein => PlanckEinsteinTerms,
            _ => throw new ArgumentOutOfRangeException(nameof(type))
        };
    /// <summary>
    /// Free slots plus this type's own rows. With 2 logarithmic, 3 power and 4 Planck–Einstein
    /// terms, power may grow to 15 − 9 + 3 = 9.
    /// </summary>
    public int MaxTermCount(IdealReferenceTermType type)
        => MaxReferenceTerms - LogarithmicTerms.Count - PowerTerms.Count - PlanckEinsteinTerms.Count
            + GetReferenceTerms(type).Count;

    public void ResizeReferenceTerms(IdealReferenceTermType type, int count)
    {
        if (count < 0 || count > MaxTermCount(type)) throw new ArgumentOutOfRangeException(nameof(count));
        var terms = GetReferenceTerms(type);
        while (terms.Count > count) terms.RemoveAt(terms.Count - 1);
        while (terms.Count < count)
            terms.Add(new() { Type = type, Coefficient = 0, Exponent = type == IdealReferenceTermType.Power ? 0 : 1 });
        RenumberReferenceTerms();
        // The flat list is rebuilt in group order, so ReferenceValues packs logarithmic terms
        // first.
        ReferenceTerms.Clear();
        foreach (var term in LogarithmicTerms.Concat(PowerTerms).Concat(PlanckEinsteinTerms)) ReferenceTerms.Add(term);
        // This fixed-size DLL input vector is padded with unused rows; only typed rows are packed first.
        while (ReferenceTerms.Count < MaxReferenceTerms) ReferenceTerms.Add(new() { Type = IdealReferenceTermType.Unused });
    }
    public void SelectModel(IdealHeatCapacityModel model) { Model = model; selectionChanged = true; }

    /// <summary>
    /// Inverse of the constructor's unpacking, using the same offsets.
    /// </summary>
    private double[] ReferenceValues()
    {
        var values = new double[ReferenceParameterCount];
        values[0] = ReferenceConstants[0].Value; values[1] = ReferenceConstants[1].Value;
        for (var i = 0; i < ReferenceTerms.Count; i++) {
            values[2 + 3 * i] = (int)ReferenceTerms[i].Type;
            values[3 + 3 * i] = ReferenceTerms[i].Coefficient;
            values[4 + 3 * i] = ReferenceTerms[i].Exponent;
        }
        return values;
    }

    public IdealHeatCapacityOverride? GetOverride()
    {
        var reference = ReferenceValues();
        var gerg = GergParameters.Select(p => p.Value).ToArray();
        // The polynomial is always inherited; the model is taken from the editor only after
        // SelectModel.
        var result = new IdealHeatCapacityOverride {
            Model = selectionChanged ? (int)Model : previous?.Model,
            Polynomial = previous?.Polynomial,
            // Retain loaded data when the numeric table remains unchanged.
            Reference = reference.SequenceEqual(originalReference) ? previous?.Reference : reference,
            Gerg = gerg.SequenceEqual(originalGerg) ? previous?.Gerg : gerg
        };
        // A result with no parts set means that no override is needed.
        return result.Model is null && result.Polynomial is null && result.Reference is null && result.Gerg is null
            ? null : result;
    }

    internal static bool ValidOverrideShape(IdealHeatCapacityOverride? settings)
    {
        // Null settings and model numbers outside the enum are rejected.
        if (settings is null || settings.Model is not null
            && !System.Enum.IsDefined(typeof(IdealHeatCapacityModel), settings.Model.Value))
            return false;

        // Vectors must be finite, with at most seven polynomial coefficients, exactly 47 reference
        // values and exactly 17 GERG values.
        return (settings.Polynomial?.Length is null or <= 7)
            && (settings.Reference?.Length is null or ReferenceParameterCount)
            && (settings.Gerg?.Length is null or GergParameterCount)
            && new[] { settings.Polynomial, settings.Reference, settings.Gerg }.All(vector =>
                vector is null || vector.All(value => !double.IsNaN(value) && !double.IsInfinity(value)));
    }

    public static void Apply(int componentIndex, IdealHeatCapacityOverride? settings)
    {
        // The DllOperation scope covers the whole write and is disposed by using even when
        // ApplyCore throws.
        using var operation = DllOperation.Enter();
        ApplyCore(componentIndex, settings);
    }

    private static void ApplyCore(int componentIndex, IdealHeatCapacityOverride? settings)
    {
        // Null settings write nothing.
        if (settings is null) return;
        // Vectors are written in the order polynomial, reference, GERG. If a later write throws,
        // the earlier ones stay applied.
        if (settings.Polynomial is { } polynomial)
            if (polynomial.Length > 7) throw new ArgumentException(
                "A polynomial heat capacity model allows up to seven coefficients.");
            else SetVector(1, componentIndex, polynomial);
        if (settings.Reference is { } reference)
            SetVector(2, componentIndex, reference);
        if (settings.Gerg is { } gerg) SetVector(3, componentIndex, gerg);
        if (settings.Model is { } model)
        {
            // Attribute 5 is the same model selector that the constructor reads. The native call
            // takes every argument by reference, so the values are copied into locals.
            var attribute = 5;
            var selected = model; var status = 0;
            Subroutine.tf_set_component_parameter_c(ref attribute, ref componentIndex, ref selected, ref status);
            if (status != 0) throw new ArgumentException(
                "The selected heat capacity model has no valid parameters for this component.");
        }
    }

    private static void SetVector(int attribute, int componentIndex, double[] values)
    {
        // Non-finite values are rejected before the native call; a nonzero status returned by the
        // engine also raises ArgumentException.
        if (values.Any(v => double.IsNaN(v) || double.IsInfinity(v)))
            throw new ArgumentException("Heat capacity coefficients must be finite.");
        var count = values.Length; var status = 0;
        Subroutine.tf_set_component_property_vector_c(ref attribute, ref count, ref componentIndex, values, ref status);
        if (status != 0) throw new ArgumentException(
            "Invalid heat capacity parameters. Constants and Planck–Einstein exponents must be positive; coefficients must be finite.");
    }
}
