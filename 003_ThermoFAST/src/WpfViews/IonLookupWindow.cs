/*
 * Implements a modal ion search: the user types text, picks Name or Formula mode, and matching
 * ions from a fixed list appear as rows with a Select button. Text containing * or ? becomes an
 * anchored, case-insensitive regex that must match the whole value; other text matches any
 * substring, ignoring case. Name searches first strip hyphens and spaces from both sides and
 * lower-case them. Choosing a row stores SelectedIon and sets DialogResult, so ShowDialog returns
 * true; closing any other way leaves SelectedIon null.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ThermoFAST.Ion;
using ThermoFAST.Message;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;

namespace ThermoFAST.WpfViews;

/// <summary>
/// Row wrapper for the results grid; Formula shows "N/A" for a blank formula, but searches read
/// Ion.Formula, not this display value.
/// </summary>
public class IonLookupResult
{
    public IonLookupResult(Ion.Ion ion)
    {
        Ion = ion;
    }

    public Ion.Ion Ion { get; }
    public string Name => Ion.Name;
    public string Symbol => Ion.Symbol;
    public string Formula => string.IsNullOrWhiteSpace(Ion.Formula) ? "N/A" : Ion.Formula;
    public int Charge => Ion.Charge;
}

public partial class IonLookupWindow : Window
{
    /// <summary>
    /// Observable so the grid follows Clear and Add without rebinding.
    /// </summary>
    private readonly ObservableCollection<IonLookupResult> lookupResults = [];
    private readonly IReadOnlyList<Ion.Ion> ions;

    public IonLookupWindow(Window owner, IEnumerable<Ion.Ion> ions)
    {
        InitializeComponent();
        Owner = owner;
        // Copies the offered ions once; a null argument falls back to Ion.Ion.Items.
        this.ions = (ions ?? Ion.Ion.Items).ToList();
        dataGridLookupResults.ItemsSource = lookupResults;
    }

    public Ion.Ion SelectedIon { get; private set; }

    private void ButtonLookupSearch_Click(object sender, RoutedEventArgs e)
    {
        PerformIonLookup();
    }

    private void PerformIonLookup()
    {
        var lookupText = GetLookupText();
        // Empty or whitespace-only text reports a message and leaves the previous results on
        // screen.
        if (lookupText == "")
        {
            Misc.ProcessMessage(new EmptyMixtureComponentName());
            return;
        }

        var lookupMode = GetLookupMode();
        // ToList runs the lazy search once, so the grid and the emptiness check share the same
        // results.
        var results = GetResults(lookupText, lookupMode).ToList();
        UpdateLookupResults(results);

        if (!results.Any())
            Misc.ProcessMessage(new ComponentLookupNoResults());
    }

    private IEnumerable<IonLookupResult> GetResults(string lookupText, IonLookupMode lookupMode)
    {
        var hasWildcards = HasWildcards(lookupText);
        // Used only in Formula mode; IsNameMatch builds its own regex from the normalized text.
        var wildcardRegex = hasWildcards ? CreateWildcardRegex(lookupText, ignoreCase: true) : null;

        foreach (var ion in ions)
        {
            if (lookupMode == IonLookupMode.Name && IsNameMatch(ion, lookupText, hasWildcards, wildcardRegex))
                yield return new IonLookupResult(ion);
            else if (lookupMode == IonLookupMode.Formula &&
                     IsMatch(ion.Formula, lookupText, hasWildcards, wildcardRegex, StringComparison.OrdinalIgnoreCase))
                yield return new IonLookupResult(ion);
        }
    }

    private string GetLookupText()
    {
        return textBoxLookup.Text?.Trim() ?? "";
    }

    private IonLookupMode GetLookupMode()
    {
        if (radioButtonSearchByFormula.IsChecked == true)
            return IonLookupMode.Formula;

        return IonLookupMode.Name;
    }

    private void UpdateLookupResults(IEnumerable<IonLookupResult> results)
    {
        lookupResults.Clear();
        foreach (var result in results)
            lookupResults.Add(result);
    }

    private void ButtonSelectResult_Click(object? sender, RoutedEventArgs e)
    {
        // Each Select button's DataContext is the IonLookupResult of its row.
        if (sender is not Button { DataContext: IonLookupResult result })
            return;

        SelectedIon = result.Ion;
        // Setting DialogResult closes the dialog.
        DialogResult = true;
    }

    private void ButtonCloseLookup_Click(object sender, RoutedEventArgs e)
    {
        Close();
    }

    private void TextBoxLookup_KeyDown(object sender, KeyEventArgs e)
    {
        if (e.Key != Key.Enter)
            return;

        PerformIonLookup();
        // Marked handled so the Enter key is not processed further.
        e.Handled = true;
    }

    /// <summary>
    /// Example: "Hydrogen-carb" normalizes to "hydrogencarb" and matches "Hydrogen Carbonate"
    /// through "hydrogencarbonate"; with wildcards, "sulf*" matches "Sulfate" but "ulf*" does not,
    /// because the pattern is anchored.
    /// </summary>
    private static bool IsNameMatch(Ion.Ion ion, string lookupText, bool hasWildcards, Regex wildcardRegex)
    {
        var normalizedLookupText = NormalizeNameLookupText(lookupText);
        var regex = hasWildcards
            ? CreateWildcardRegex(normalizedLookupText, ignoreCase: true)
            : wildcardRegex;

        return IsMatch(NormalizeNameLookupText(ion.Name), normalizedLookupText, hasWildcards, regex, StringComparison.OrdinalIgnoreCase);
    }

    private static bool HasWildcards(string lookupText)
    {
        return lookupText.Contains("*") || lookupText.Contains("?");
    }

    private static bool IsMatch(string candidate, string lookupText, bool hasWildcards, Regex wildcardRegex, StringComparison comparison)
    {
        // Blank names or formulas never match.
        if (string.IsNullOrWhiteSpace(candidate))
            return false;

        if (hasWildcards)
            return wildcardRegex.IsMatch(candidate);

        return candidate.IndexOf(lookupText, comparison) >= 0;
    }

    private static string NormalizeNameLookupText(string lookupText)
    {
        // Lower-casing follows the current culture.
        return lookupText?.ToLower().Replace("-", "").Replace(" ", "") ?? "";
    }

    private static Regex CreateWildcardRegex(string lookupText, bool ignoreCase)
    {
        // Regex.Escape turns * and ? into \* and \?, which are then swapped for .* and .; for
        // example "SO?" becomes "^SO.$" and matches only three-character values that start with
        // SO.
        var pattern = "^" + Regex.Escape(lookupText)
            .Replace("\\*", ".*")
            .Replace("\\?", ".") + "$";

        RegexOptions options = RegexOptions.CultureInvariant;
        if (ignoreCase)
            options |= RegexOptions.IgnoreCase;

        return new Regex(pattern, options);
    }
}
