/*
 * Code-behind for the component search window. Pressing Enter or the search button runs
 * PerformComponentLookup. It reads the trimmed text and the mode from the radio buttons, collects
 * matches through ComponentLookup, and refills the observable collection bound to the grid. Each
 * row's button asks the main window to add or remove that component. Afterwards every row is
 * resynced from calculator.SelectedComponents, which is always the source of truth for what is
 * selected.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ThermoFAST.Message;
using ThermoFAST.PureFluid;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for ComponentLookupWindow.xaml
    /// </summary>
    public partial class ComponentLookupWindow : Window
    {
        private readonly TFCalculator calculator;
        private readonly MainWindow mainWindow;
        /// <summary>
        /// Bound once as the grid's ItemsSource in the constructor. It is cleared and refilled
        /// rather than replaced, so the binding stays valid.
        /// </summary>
        private readonly System.Collections.ObjectModel.ObservableCollection<ComponentLookupResult> lookupResults =
            new System.Collections.ObjectModel.ObservableCollection<ComponentLookupResult>();

        public ComponentLookupWindow(MainWindow owner, TFCalculator calculator)
        {
            InitializeComponent();

            // Also kept as mainWindow, because adding and removing components are delegated to the
            // main window.
            Owner = owner;
            this.mainWindow = owner;
            this.calculator = calculator;
            dataGridLookupResults.ItemsSource = lookupResults;
        }

        private void ButtonLookupSearch_Click(object sender, RoutedEventArgs e)
        {
            PerformComponentLookup();
        }

        private void PerformComponentLookup()
        {
            var lookupText = GetLookupText();
            // Whitespace-only input trims to "", so it reports a message and leaves earlier
            // results in the grid.
            if (lookupText == "")
            {
                Misc.ProcessMessage(new EmptyMixtureComponentName());
                return;
            }

            var lookupMode = GetLookupMode();
            // ToList runs the lazy GetResults once, so the grid fill and the empty check below
            // share one set of results.
            var results = GetResults(lookupText, lookupMode)?.ToList() ?? new List<ComponentLookupResult>();

            UpdateLookupResults(results);

            // The grid has already been cleared at this point, so no results means an empty grid
            // plus a message.
            if (!results.Any())
            {
                Misc.ProcessMessage(new ComponentLookupNoResults());
            }
        }

        private IEnumerable<ComponentLookupResult> GetResults(string lookupText, ComponentLookupMode lookupMode)
        {
            var matches = GetMatchingComponents(lookupText, lookupMode);
            foreach (var resultItem in matches)
            {
                // In Name mode the dictionary key is the matched synonym. It is shown only when it
                // differs from the component's own name; a key equal to Name yields "".
                string synonym = lookupMode == ComponentLookupMode.Name && resultItem.Key != resultItem.Value.Name
                    ? resultItem.Key
                    : "";
                var component = resultItem.Value;
                yield return new ComponentLookupResult(component, synonym, calculator.SelectedComponents.Items.Contains(component));
            }
        }

        /// <summary>
        /// Name mode merges three searches. Synonym matches come first, and formula and CAS matches
        /// are added only for components not yet present. A component found by synonym therefore
        /// keeps its synonym key. Formula and CAS modes each run a single case-insensitive search.
        /// </summary>
        private Dictionary<string, BuiltinComponent> GetMatchingComponents(string lookupText, ComponentLookupMode lookupMode)
        {
            if (lookupMode == ComponentLookupMode.Name)
            {
                var exactMatches = ComponentLookup.BySynonym(lookupText, caseSensitive: false);
                AddAdditionalNameSearchMatches(exactMatches, ComponentLookup.ByFormula(lookupText, caseSensitive: false));
                AddAdditionalNameSearchMatches(exactMatches, ComponentLookup.ByCasRegistryNumber(lookupText, caseSensitive: false));
                return exactMatches;
            }

            return lookupMode == ComponentLookupMode.Formula
                ? ComponentLookup.ByFormula(lookupText, caseSensitive: false)
                : ComponentLookup.ByCasRegistryNumber(lookupText, caseSensitive: false);
        }

        private static void AddAdditionalNameSearchMatches(
            Dictionary<string, BuiltinComponent> matches,
            Dictionary<string, BuiltinComponent> additionalMatches)
        {
            foreach (var additionalMatch in additionalMatches.Values)
            {
                // Duplicates are detected by component, not by key. New entries are keyed by the
                // canonical name through the indexer, so an entry already stored under that key is
                // replaced.
                if (!matches.Values.Contains(additionalMatch))
                {
                    matches[additionalMatch.Name] = additionalMatch;
                }
            }
        }

        private string GetLookupText()
        {
            // A null Text becomes "", so callers can compare with "" directly.
            return textBoxLookup.Text?.Trim() ?? "";
        }

        private ComponentLookupMode GetLookupMode()
        {
            // CAS is checked before Formula, and Name is the fallback when neither is checked.
            if (radioButtonSearchByCas.IsChecked == true)
            {
                return ComponentLookupMode.Cas;
            }

            if (radioButtonSearchByFormula.IsChecked == true)
            {
                return ComponentLookupMode.Formula;
            }

            return ComponentLookupMode.Name;
        }
        private void UpdateLookupResults(IEnumerable<ComponentLookupResult> results)
        {
            lookupResults.Clear();
            foreach (var result in results)
            {
                // IsSelected is recomputed from the calculator here as well as in GetResults, so
                // every row shows the selection at the moment it is added.
                result.IsSelected = calculator.SelectedComponents.Items.Contains(result.Component);
                lookupResults.Add(result);
            }
        }

        private void ButtonToggleResult_Click(object sender, RoutedEventArgs e)
        {
            // The button's DataContext is the row's result, so the click acts on that row's
            // component.
            if (!(sender is Button button && button.DataContext is ComponentLookupResult result))
            {
                return;
            }

            // The action depends on the calculator's current selection rather than on
            // result.IsSelected, so a stale row still toggles correctly. A failed Try… call leaves
            // the flag unchanged.
            if (calculator.SelectedComponents.Items.Contains(result.Component))
            {
                if (mainWindow.TryRemoveComponentFromSelection(result.Component))
                {
                    result.IsSelected = false;
                }
            }
            else if (mainWindow.TryAddComponentFromLookup(result.Component))
            {
                result.IsSelected = true;
            }

            // Resyncs every row, not just this one, so the grid matches the selection whatever the
            // main window changed.
            RefreshSelectionState();
        }

        private void RefreshSelectionState()
        {
            // Iterates over a snapshot, and Items.Refresh then redraws the grid with the updated
            // labels.
            foreach (var result in lookupResults.ToList())
            {
                result.IsSelected = calculator.SelectedComponents.Items.Contains(result.Component);
            }

            dataGridLookupResults.Items.Refresh();
        }
        private void ButtonCloseLookup_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        private void TextBoxLookup_KeyDown(object sender, KeyEventArgs e)
        {
            // Only Return runs a search; marking the event handled stops further handling of that
            // key.
            if (e.Key == Key.Return)
            {
                PerformComponentLookup();
                e.Handled = true;
            }
        }

    }
}
