/*
 * Implements a modal electrolyte search dialog over a fixed snapshot of electrolytes, taken at
 * construction. A search starts from the button or from Enter in the text box.
 * PerformElectrolyteLookup reads the trimmed text and the checked mode, runs the lazy GetResults
 * filter once, and replaces the grid's bound collection with the matches. Name mode normalises
 * both sides and tries the name before the synonyms, while formula and registry modes compare the
 * raw fields. With '*' or '?', a match is an anchored, case-insensitive regex; without them, it is
 * a case-insensitive substring test. A row's Select button stores the electrolyte and closes the
 * dialog with a true result.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using ThermoFAST.Message;
using ThermoFAST.Utility;


namespace ThermoFAST.WpfViews
{
    public partial class ElectrolyteLookupWindow : Window
    {
        /// <summary>
        /// Materialised once in the constructor, so every search walks the same fixed list.
        /// </summary>
        private readonly IReadOnlyList<Electrolyte.Electrolyte> electrolytes;
        /// <summary>
        /// Bound to the grid as its ItemsSource; each search clears and refills it.
        /// </summary>
        private readonly ObservableCollection<ElectrolyteLookupResult> lookupResults = new();

        public ElectrolyteLookupWindow(Window owner, IEnumerable<Electrolyte.Electrolyte>? electrolytes)
        {
            InitializeComponent();

            Owner = owner;
            // A null argument falls back to Electrolyte.Items, and ToList takes the snapshot.
            this.electrolytes = (electrolytes ?? Electrolyte.Electrolyte.Items).ToList();
            // Assigned after InitializeComponent, because the grid field is only set there.
            dataGridLookupResults.ItemsSource = lookupResults;
        }

        /// <summary>
        /// Stays null unless a row's Select button was clicked; the caller reads it after
        /// ShowDialog returns true.
        /// </summary>
        public Electrolyte.Electrolyte? SelectedElectrolyte { get; private set; }

        private void ButtonLookupSearch_Click(object sender, RoutedEventArgs e)
        {
            PerformElectrolyteLookup();
        }

        private void PerformElectrolyteLookup()
        {
            var lookupText = GetLookupText();

            // Blank input after trimming shows a message and skips the search, so the previous
            // results stay in the grid.
            if (lookupText == "")
            {
                Misc.ProcessMessage(new EmptyMixtureComponentName());
                return;
            }

            var lookupMode = GetLookupMode();
            // ToList runs the lazy filter exactly once, so the grid and the empty check see the
            // same results.
            var results = GetResults(lookupText, lookupMode).ToList();
            UpdateLookupResults(results);

            if (!results.Any())
            {
                Misc.ProcessMessage(new ComponentLookupNoResults());
            }
        }

        /// <summary>
        /// Lazy iterator. Only name mode fills Synonym; formula and registry hits carry an empty
        /// one. The regex built here from the raw text serves formula and registry modes, while
        /// name mode builds its own from normalised text.
        /// </summary>
        private IEnumerable<ElectrolyteLookupResult> GetResults(string lookupText, ElectrolyteLookupMode lookupMode)
        {
            var hasWildcards = HasWildcards(lookupText);
            var wildcardRegex = hasWildcards ? CreateWildcardRegex(lookupText, true) : null;

            foreach (var electrolyte in electrolytes)
            {
                switch (lookupMode)
                {
                    case ElectrolyteLookupMode.Name:
                        var matchingSynonym = FindFirstMatchingSynonym(electrolyte, lookupText, hasWildcards, wildcardRegex);
                        if (matchingSynonym != null)
                        {
                            yield return new ElectrolyteLookupResult(electrolyte, matchingSynonym);
                        }
                        break;

                    case ElectrolyteLookupMode.Formula:
                        if (IsMatch(electrolyte.Formula, lookupText, hasWildcards, wildcardRegex, StringComparison.OrdinalIgnoreCase))
                        {
                            yield return new ElectrolyteLookupResult(electrolyte, "");
                        }
                        break;

                    case ElectrolyteLookupMode.Cas:
                        if (IsMatch(electrolyte.CasRegistryNumber, lookupText, hasWildcards, wildcardRegex, StringComparison.OrdinalIgnoreCase))
                        {
                            yield return new ElectrolyteLookupResult(electrolyte, "");
                        }
                        break;
                }
            }
        }

        private string GetLookupText()
        {
            return textBoxLookup.Text?.Trim() ?? "";
        }

        private ElectrolyteLookupMode GetLookupMode()
        {
            // The checks run in the order registry, formula, default name; the radio group lets
            // only one be checked.
            if (radioButtonSearchByCas.IsChecked.GetValueOrDefault())
            {
                return ElectrolyteLookupMode.Cas;
            }
            if (radioButtonSearchByFormula.IsChecked.GetValueOrDefault())
            {
                return ElectrolyteLookupMode.Formula;
            }

            return ElectrolyteLookupMode.Name;
        }

        private void UpdateLookupResults(IEnumerable<ElectrolyteLookupResult> results)
        {
            lookupResults.Clear();

            foreach (var result in results)
            {
                lookupResults.Add(result);
            }
        }

        private void ButtonSelectResult_Click(object sender, RoutedEventArgs e)
        {
            // Inside the grid's cell template, the button's DataContext is that row's result
            // object.
            if (sender is not Button button || button.DataContext is not ElectrolyteLookupResult result)
            {
                return;
            }

            SelectedElectrolyte = result.Electrolyte;
            // Setting DialogResult on the modal window closes it and makes ShowDialog return true.
            DialogResult = true;
        }

        private void ButtonCloseLookup_Click(object sender, RoutedEventArgs e)
        {
            // Closing without a DialogResult makes ShowDialog return false, and
            // SelectedElectrolyte keeps its earlier value.
            Close();
        }

        private void TextBoxLookup_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Enter)
            {
                PerformElectrolyteLookup();
                // Marking the key handled stops Enter from being processed any further.
                e.Handled = true;
            }
        }

        private static string? FindFirstMatchingSynonym(Electrolyte.Electrolyte electrolyte, string lookupText, bool hasWildcards, Regex? wildcardRegex)
        {
            var normalizedLookupText = NormalizeNameLookupText(lookupText);
            // Hyphens and spaces are stripped from the pattern as well as from the candidates. For
            // example, "Sodium chl*" becomes "sodiumchl*", which becomes "^sodiumchl.*$" and
            // matches the candidate "Sodium-Chloride" normalised to "sodiumchloride".
            var normalizedWildcardRegex = hasWildcards ? CreateWildcardRegex(normalizedLookupText, true) : wildcardRegex;

            // The name is tried before the synonyms and the first hit wins, so when the name
            // itself matches, the Synonym column shows the name.
            foreach (var candidate in EnumerateSynonymCandidates(electrolyte))
            {
                if (IsMatch(NormalizeNameLookupText(candidate), normalizedLookupText, hasWildcards, normalizedWildcardRegex, StringComparison.OrdinalIgnoreCase))
                {
                    return candidate;
                }
            }

            return null;
        }

        private static IEnumerable<string> EnumerateSynonymCandidates(Electrolyte.Electrolyte electrolyte)
        {
            if (!string.IsNullOrWhiteSpace(electrolyte.Name))
            {
                yield return electrolyte.Name;
            }

            if (electrolyte.Synonyms == null)
            {
                yield break;
            }

            foreach (var synonym in electrolyte.Synonyms)
            {
                if (!string.IsNullOrWhiteSpace(synonym))
                {
                    yield return synonym;
                }
            }
        }

        private static bool HasWildcards(string lookupText)
        {
            return lookupText.Contains("*") || lookupText.Contains("?");
        }

        private static bool IsMatch(string? candidate, string lookupText, bool hasWildcards, Regex? wildcardRegex, StringComparison comparison)
        {
            // Blank or null fields never match, not even with a pattern of "*".
            if (string.IsNullOrWhiteSpace(candidate))
            {
                return false;
            }

            if (hasWildcards)
            {
                // Callers pass a non-null regex whenever hasWildcards is true.
                return wildcardRegex!.IsMatch(candidate);
            }

            // Without wildcards this is a substring test, so "NaC" matches "NaCl".
            return candidate.IndexOf(lookupText, comparison) >= 0;
        }

        private static string NormalizeNameLookupText(string lookupText)
        {
            // Lowercasing follows the current culture. A null input gives "".
            return lookupText?.ToLower().Replace("-", "").Replace(" ", "") ?? "";
        }

        private static Regex CreateWildcardRegex(string lookupText, bool ignoreCase)
        {
            // Escape turns '*' into "\*" and '?' into "\?", and these are then mapped to ".*" and
            // "."; for example, "Na?l" becomes "^Na.l$". The anchors require a whole-string match.
            var pattern = "^" + Regex.Escape(lookupText).Replace("\\*", ".*").Replace("\\?", ".") + "$";
            var options = RegexOptions.CultureInvariant;
            if (ignoreCase)
            {
                options |= RegexOptions.IgnoreCase;
            }

            return new Regex(pattern, options);
        }
    }

    /// <summary>
    /// One grid row. Synonym holds the matched name or synonym in name mode, and "" otherwise.
    /// </summary>
    public class ElectrolyteLookupResult
    {
        public ElectrolyteLookupResult(Electrolyte.Electrolyte electrolyte, string synonym)
        {
            Electrolyte = electrolyte;
            Synonym = synonym;
        }

        public Electrolyte.Electrolyte Electrolyte { get; }

        public string Name => Electrolyte.Name;

        public string Synonym { get; }

        /// <summary>
        /// Blank fields are shown as "N/A", for display only; matching reads the raw Electrolyte
        /// fields.
        /// </summary>
        public string CasRegistryNumber => string.IsNullOrWhiteSpace(Electrolyte.CasRegistryNumber) ? "N/A" : Electrolyte.CasRegistryNumber;

        public string Formula => string.IsNullOrWhiteSpace(Electrolyte.Formula) ? "N/A" : Electrolyte.Formula;
    }
}
