/*
 * Drives a two-pane viewer that shows counts of the available experimental data, lets the user
 * narrow that data by type, system, components and phase, and fills a table and a scatter plot
 * with the matching published rows. The same controls serve three modes. Solid solubility and
 * hydrate equilibrium load literature rows for a chosen component pair through the tuning
 * calculator and the hydrate catalogue. Catalogued types are queried by type from the experimental
 * data catalogue. Every filter change goes through Options_SelectionChanged into
 * UpdateComponentLists and UpdateOptions, which discard earlier results; Retrieve Data then builds
 * the columns, dataset list and graph, and each dataset selection re-renders them. Model
 * predictions run on a BackgroundWorker behind a modal progress window, using a private calculator
 * seeded from the owner's models and units.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using OxyPlot;
using OxyPlot.Axes;
using OxyPlot.Series;
using OxyPlot.Wpf;
using ThermoFAST.Utility;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using ThermoFAST.Message;
using ThermoFAST.Converters;
using ThermoFAST.Tuning;
using ThermoFAST.ModelSources;
using ThermoFAST.ExperimentalData;
using ThermoFAST.Bip;

namespace ThermoFAST.WpfViews
{
    /// <summary>Interaction logic for the experimental datasets viewer.</summary>
    public partial class ExperimentalDataWindow : Window
    {
        /// <summary>
        /// Every dataset from the last catalogue retrieval, in list order; the dataset list binds
        /// to it, and view-all renders all of it.
        /// </summary>
        private List<CatalogueDatasetItem> catalogueItems = new List<CatalogueDatasetItem>();
        /// <summary>
        /// The datasets currently rendered: the single selected item, or a copy of catalogueItems
        /// when nothing is selected.
        /// </summary>
        private List<CatalogueDatasetItem> shownCatalogueItems = new List<CatalogueDatasetItem>();
        /// <summary>
        /// Table rows for shownCatalogueItems, filled through the out parameter of
        /// ExperimentalCatalogueView.BuildTable; the plot groups them by Item to make one series
        /// per dataset.
        /// </summary>
        private List<CatalogueTableRow> catalogueRows = new List<CatalogueTableRow>();
        /// <summary>
        /// Maps each plotted series back to its dataset, so the legend can find its source link and
        /// a redraw can carry over which datasets the user hid.
        /// </summary>
        private readonly Dictionary<ScatterSeries, CatalogueDatasetItem> catalogueSeries = new Dictionary<ScatterSeries, CatalogueDatasetItem>();
        /// <summary>
        /// Uncertainty columns of the current catalogue table, kept apart so the Show uncertainties
        /// box can toggle them without rebuilding the grid.
        /// </summary>
        private readonly List<DataGridColumn> catalogueUncertaintyColumns = new List<DataGridColumn>();
        /// <summary>
        /// System labels for catalogue data; CatalogueSummariesForSystemType matches these exact
        /// strings to pick one- or two-component datasets.
        /// </summary>
        private const string PureComponentSystem = "Pure component";
        private const string BinaryMixtureSystem = "Binary mixture";
        /// <summary>
        /// Raised while catalogue controls are refilled in code. DatasetSelection_Changed,
        /// CatalogueAxis_Changed and PopulateCatalogueGraph return early while it is set, so one
        /// refresh follows a batch of changes instead of one per change.
        /// </summary>
        private bool updatingCatalogue;
        /// <summary>
        /// The owner's calculator; its units, models and overrides are read when data are retrieved
        /// or predicted, and comparisons are computed with it.
        /// </summary>
        private readonly TFCalculator controller;

        /// <summary>
        /// An empty or null note collapses the row so no blank line takes space under the grid.
        /// </summary>
        private void ShowComparisonNote(string note)
        {
            textHydrateDataNote.Text = note;
            textHydrateDataNote.Visibility = String.IsNullOrEmpty(note)
                ? Visibility.Collapsed : Visibility.Visible;
        }

        /// <summary>
        /// Removes only the columns added for predictions and leaves the measured ones; the list is
        /// emptied so a later build starts from none.
        /// </summary>
        private void ClearComparisonColumns()
        {
            foreach (var column in predictionColumns)
            {
                dataGridExperimentalData.Columns.Remove(column);
            }

            predictionColumns.Clear();
        }

        /// <summary>
        /// A new water fraction makes hydrate comparison columns stale, so they and their note are
        /// dropped. In solid solubility and catalogue modes the water box plays no part, and edits
        /// are ignored.
        /// </summary>
        private void HydrateModelInput_Changed(object sender, TextChangedEventArgs e)
        {
            if (IsSfe || IsCatalogue)
            {
                return;
            }

            ClearComparisonColumns();
            ShowComparisonNote("");
        }

        /// <summary>
        /// Predicts each row shown in the grid on a worker, then adds a value column and a residual
        /// column per model. Catalogue rows are predicted from their dataset and raw row. Hydrate
        /// rows use the guest names, their mole fractions, the typed water fraction and the
        /// measured pressure and temperature. Only displayed rows are used, so selecting one
        /// dataset limits the work to it.
        /// </summary>
        private void CompareDisplayedRows()
        {
            var displayed = dataGridExperimentalData.ItemsSource as IEnumerable;
            if (displayed == null)
            {
                return;
            }

            // Every displayed item must be a ComparisonTableRow, since Cast throws on anything
            // else; this is only reached outside solid solubility mode.
            var rows = displayed.Cast<ComparisonTableRow>().ToList();
            if (rows.Count == 0)
            {
                return;
            }

            // Captured once so the completion step labels columns by the mode in force when the
            // run began.
            var catalogue = IsCatalogue;
            // Simple hydrates have one guest and binary hydrates two; catalogue rows need no list
            // because their dataset carries the components.
            var guestNames = IsSimpleHydrate
                ? new[] { Calculator.Component1.Name }
                : catalogue ? Array.Empty<string>()
                    : new[] { Calculator.Component1.Name, Calculator.Component2.Name };
            var waterMoleFraction = 0.0;
            if (!catalogue)
            {
                // The negated comparisons also reject NaN, since any comparison with NaN is false.
                // The value must lie strictly between 0 and 1: 0.5 passes, 0 and 1 fail.
                if (!TryReadFraction(textModelWater.Text, out waterMoleFraction)
                    || !(waterMoleFraction > 0.0) || !(waterMoleFraction < 1.0))
                {
                    ShowComparisonNote("Enter a model water mole fraction greater than 0 and less than 1.");
                    textModelWater.Focus();
                    return;
                }
            }

            // Read on the UI thread before the worker starts. Hydrate pressures shown in the
            // user's unit are converted to megapascals per row, while temperatures are passed with
            // their unit.
            var temperatureUnit = viewer.UserUnits.TemperatureUnit;
            var pressureUnit = viewer.UserUnits.PressureUnit;
            // Old comparison columns go before the run, so a failed or cancelled run leaves none
            // behind.
            ClearComparisonColumns();
            ShowComparisonNote("");

            // Filled on the worker in row order, so predictions[i] belongs to rows[i]; it is read
            // only in the completion step.
            var predictions = new List<ModelComparison>(rows.Count);
            var calculation = new ExperimentalModelComparison(controller);

            RunPrediction((sender, args) =>
            {
                var worker = (BackgroundWorker)sender;
                var lastProgress = -1;

            // One DllOperation scope spans the whole loop, with no cancellation token;
            // cancellation is checked through the worker instead.
            using (DllOperation.Enter(System.Threading.CancellationToken.None))
            {
                for (var i = 0; i < rows.Count; i++)
                {
                    // Checked before each row so closing the progress window stops between
                    // predictions; the completion step then sees a cancelled run and adds no
                    // columns.
                    if (worker.CancellationPending)
                    {
                        args.Cancel = true;
                        return;
                    }

                    if (rows[i] is CatalogueTableRow catalogueRow)
                    {
                        predictions.Add(calculation.Catalogue(
                            catalogueRow.Item.Dataset, catalogueRow.RawRow));
                    }
                    else
                    {
                        var hydrate = ((HydrateTableRow)rows[i]).Measurement;
                        var pressure = Unit.Convert(
                            hydrate.Pressure, pressureUnit, Unit.Megapascals);
                        predictions.Add(calculation.Hydrate(guestNames,
                            hydrate.Composition1, hydrate.Composition2,
                            waterMoleFraction, pressure, hydrate.Temperature,
                            temperatureUnit));
                    }

                    // Integer percent of rows done, reported only when it changes. With 3 rows it
                    // reports 33, 66 and 100; with 1000 rows it reports every ten rows, 100
                    // reports in all.
                    var progress = (i + 1) * 100 / rows.Count;
                    if (progress != lastProgress)
                    {
                        worker.ReportProgress(progress);
                        lastProgress = progress;
                    }
                }
            }

                // A cancel request that arrives after the last row still marks the run cancelled,
                // so no columns are added.
                if (worker.CancellationPending)
                {
                    args.Cancel = true;
                }
            }, (success) =>
            {
                // On cancel or error nothing is shown; RunPrediction reports any error itself.
                if (!success)
                {
                    return;
                }

                // The distinct cell keys of all predictions, in the order first seen. A model with
                // cells for only some rows still gets a column, and its other rows stay blank.
                var modelNames = predictions.SelectMany(p => p.Cells.Keys).Distinct().ToArray();
                for (var i = 0; i < rows.Count; i++)
                {
                    // Every row receives the same modelNames array, and the columns below bind
                    // ModelCells by position, so column pair i refers to modelNames[i] on every
                    // row.
                    rows[i].Show(predictions[i], modelNames);
                }

                for (var i = 0; i < modelNames.Length; i++)
                {
                    // Each model gets a value column and then a model-minus-measured column.
                    // Catalogue residual headers name the model; hydrate residual headers carry
                    // the temperature unit instead.
                    AddComparisonColumn(
                        catalogue ? "Model " + modelNames[i] : "Predicted " + modelNames[i],
                        $"ModelCells[{i}].Value");
                    AddComparisonColumn(catalogue
                            ? "Model − measured " + modelNames[i]
                            : "Model minus measured / " + temperatureUnit,
                        $"ModelCells[{i}].Residual");
                }

                // Each row's explanation of its predictions (the model used, or why none).
                AddComparisonColumn("Model note", "ModelNote");
            });
        }

        /// <summary>
        /// Tries the user's culture first, then the invariant one. On a comma-decimal system "0,5"
        /// and "0.5" both read as 0.5: Float allows no thousands separators, so "0.5" fails the
        /// first parse rather than being read as a grouped number.
        /// </summary>
        private static bool TryReadFraction(string text, out double value)
        {
            return double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, out value)
                || double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
        }

        /// <summary>
        /// G10 shows up to ten significant digits. Blank null and fallback values hide cells that a
        /// row lacks. Registering the column in predictionColumns lets ClearComparisonColumns
        /// remove it.
        /// </summary>
        private void AddComparisonColumn(string label, string property)
        {
            var column = new DataGridTextColumn()
            {
                Header = label,
                SortMemberPath = property,
                Binding = new Binding(property) { Mode = BindingMode.OneWay, StringFormat = "G10", TargetNullValue = "", FallbackValue = "" }
            };

            predictionColumns.Add(column);
            dataGridExperimentalData.Columns.Add(column);
        }
        /// <summary>
        /// Any selected data type other than the two literature items counts as catalogue mode.
        /// </summary>
        private bool IsCatalogue { get { return comboBoxDataType.SelectedItem != null && !IsSfe && !IsHydrate; } }
        /// <summary>
        /// Compares against the catalogue label, so the hydrate label "Binary" never matches.
        /// </summary>
        private bool IsBinaryCatalogue { get { return Equals(comboBoxSystemType.SelectedItem, BinaryMixtureSystem); } }
        /// <summary>
        /// With no dataset selected, the table and plot show every retrieved dataset at once.
        /// </summary>
        private bool ViewAll { get { return listBoxDatasets.SelectedItem == null; } }
        private ExperimentalDatasetType? CatalogueType { get { return GetCatalogueType(comboBoxDataType.SelectedItem as ComboBoxItem); } }

        /// <summary>
        /// The Tag names an ExperimentalDatasetType member; untagged items, such as the two
        /// literature types, give null. A tag naming no member makes Enum.Parse throw.
        /// </summary>
        private static ExperimentalDatasetType? GetCatalogueType(ComboBoxItem item)
        {
            var tag = item?.Tag as string;
            return tag == null ? (ExperimentalDatasetType?)null
                : (ExperimentalDatasetType)System.Enum.Parse(typeof(ExperimentalDatasetType), tag);
        }

        /// <summary>
        /// Fills the overview with dataset and row counts per data type plus a total. Solid
        /// solubility uses the calculator's literature counts, hydrates sum their simple and binary
        /// counts, and catalogue types query the catalogue by the item's type.
        /// </summary>
        private void PopulateAvailableData()
        {
            var catalogue = ExperimentalDataCatalogue.Default;
            var options = comboBoxDataType.Items.Cast<ComboBoxItem>().ToArray();
            var counts = options.Select(item =>
            {
                if (ReferenceEquals(item, solidSolubilityType))
                {
                    return Calculator.SfeLiteratureCounts();
                }
                if (ReferenceEquals(item, hydrateEquilibriumType))
                {
                    var simple = HydrateDataCatalogue.GetSimpleCounts();
                    var binary = HydrateDataCatalogue.GetBinaryCounts();
                    return (simple.Item1 + binary.Item1, simple.Item2 + binary.Item2);
                }
                var datasets = catalogue.Find(new DatasetQuery { Type = GetCatalogueType(item) });
                return (datasets.Count, datasets.Sum(dataset => dataset.RowCount));
            }).ToArray();
            // The total row has the same anonymous type as the others, which is why its label is
            // cast to object to match item.Content; Append needs one element type. IsTotal drives
            // the bold style in the overview template.
            availableDataSummary.ItemsSource = options.Zip(counts, (item, count) => new
            {
                Type = item.Content,
                Datasets = count.Item1,
                Rows = count.Item2,
                IsTotal = false
            }).Append(new
            {
                Type = (object)"Total",
                Datasets = counts.Sum(count => count.Item1),
                Rows = counts.Sum(count => count.Item2),
                IsTotal = true
            }).ToArray();
        }

        /// <summary>
        /// Offers a label only for component counts found among datasets of the selected type, with
        /// pure before binary. Datasets with more than two components get no label, so this
        /// selector can't reach them.
        /// </summary>
        private string[] CatalogueSystemTypes()
        {
            var datasets = ExperimentalDataCatalogue.Default.Find(new DatasetQuery { Type = CatalogueType });
            var components = datasets.Select(dataset => dataset.Components.Count).Distinct().ToArray();
            var labels = new List<string>();
            if (components.Contains(1))
            {
                labels.Add(PureComponentSystem);
            }
            if (components.Contains(2))
            {
                labels.Add(BinaryMixtureSystem);
            }
            return labels.ToArray();
        }

        /// <summary>
        /// Any other selection, including an empty selector, yields no datasets.
        /// </summary>
        private IEnumerable<DatasetSummary> CatalogueSummariesForSystemType()
        {
            var datasets = ExperimentalDataCatalogue.Default.Find(
                new DatasetQuery { Type = CatalogueType });
            switch (comboBoxSystemType.SelectedItem as string)
            {
                case PureComponentSystem:
                    return datasets.Where(dataset => dataset.Components.Count == 1);
                case BinaryMixtureSystem:
                    return datasets.Where(dataset => dataset.Components.Count == 2);
                default:
                    return Enumerable.Empty<DatasetSummary>();
            }
        }

        /// <summary>
        /// A dataset matches when it lists the first component and, for binary systems, also a
        /// different second one; the same name chosen twice in binary mode matches nothing.
        /// </summary>
        private IEnumerable<DatasetSummary> CatalogueSummariesForSelection(
            IEnumerable<DatasetSummary> available)
        {
            var first = comboBoxComponent1.SelectedItem as string;
            var second = comboBoxComponent2.SelectedItem as string;
            return available.Where(dataset => dataset.Components.Contains(first)
                && (!IsBinaryCatalogue || (first != second && dataset.Components.Contains(second))));
        }

        /// <summary>
        /// The final catalogue filter, used by Retrieve Data and the "no matches" check: system,
        /// components, then an exact match on the phase label.
        /// </summary>
        private IEnumerable<DatasetSummary> FilteredCatalogueSummaries()
        {
            var phase = comboBoxEquilibriumKind.SelectedItem as string;
            return CatalogueSummariesForSelection(CatalogueSummariesForSystemType())
                .Where(dataset => CatalogueDatasetItem.PhaseLabel(dataset) == phase);
        }

        /// <summary>
        /// Rebuilds the catalogue component selectors. Pure systems list every component in ordinal
        /// order. Binary systems list only components that occur in some pair and limit the second
        /// list to partners of the first. When updatePhaseChoices is set, phases are rebuilt from
        /// datasets matching the new selection.
        /// </summary>
        private void UpdateCatalogueComponents(bool resetSelection, bool updatePhaseChoices)
        {
            var available = CatalogueSummariesForSystemType().ToArray();
            var components = available.SelectMany(dataset => dataset.Components)
                                      .Distinct()
                                      .OrderBy(component => component, StringComparer.Ordinal);

            // Binary datasets have exactly two components, so Components[0] and [1] form the pair;
            // the partner lookup is symmetric.
            var partners = IsBinaryCatalogue
                ? FindPairPartners(available.Select(
                    dataset => (dataset.Components[0], dataset.Components[1])))
                : null;
            if (partners == null)
            {
                UpdateComponentChoices(components, null, resetSelection);
            }
            else
            {
                UpdateComponentChoices(
                    components.Where(partners.Contains),
                    component => partners[component].OrderBy(name => name, StringComparer.Ordinal),
                    resetSelection);
            }

            // Phase filtering must follow component filtering. Otherwise a phase
            // selected for a previous filter can silently hide a new selection.
            if (!updatePhaseChoices)
            {
                return;
            }
            // Other labels sort first and the bubble and dew point labels last, each group
            // alphabetical: {Dew point, SVE, Bubble point, SLE} gives SLE, SVE, Bubble point, Dew
            // point. The first is selected, so a phase is always chosen when any dataset matches.
            var phases = CatalogueSummariesForSelection(available)
                .Select(CatalogueDatasetItem.PhaseLabel)
                .Distinct()
                .OrderBy(p => p == "Bubble point" || p == "Dew point")
                .ThenBy(p => p)
                .ToArray();
            // Runs inside UpdateComponentLists, whose updatingComponents flag keeps these
            // assignments from re-entering Options_SelectionChanged.
            comboBoxEquilibriumKind.ItemsSource = phases;
            comboBoxEquilibriumKind.SelectedItem = phases.FirstOrDefault();
        }

        /// <summary>
        /// Resets catalogue results and shows or hides the catalogue controls for the current mode.
        /// The phase selector appears only when more than one phase is available.
        /// </summary>
        private void ConfigureCatalogueMode()
        {
            var visibility = IsCatalogue ? Visibility.Visible : Visibility.Collapsed;
            labelEquilibriumKind.Visibility = comboBoxEquilibriumKind.Visibility =
                IsCatalogue && comboBoxEquilibriumKind.Items.Count > 1
                ? Visibility.Visible : Visibility.Collapsed;
            panelCatalogueAxes.Visibility = visibility;
            // Clearing the list and axis sources raises selection events; the flag keeps them from
            // rendering a half-cleared state.
            updatingCatalogue = true;
            try
            {
                catalogueItems.Clear();
                shownCatalogueItems.Clear();
                catalogueRows.Clear();
                catalogueSeries.Clear();
                listBoxDatasets.ItemsSource = null;
                comboBoxPlotX.ItemsSource = comboBoxPlotY.ItemsSource = null;
                linkShowAllDatasets.IsEnabled = false;
                textCataloguePlotNote.Text = "";
                // When the catalogue filters match nothing, Retrieve Data is disabled and a note
                // is shown. The literature modes always enable the button and validate on click
                // instead.
                var available = IsCatalogue && FilteredCatalogueSummaries().Any();
                textNoCatalogueMatches.Visibility = IsCatalogue && !available
                    ? Visibility.Visible : Visibility.Collapsed;
                buttonRetrieveData.IsEnabled = !IsCatalogue || available;
            }
            finally
            {
                updatingCatalogue = false;
            }
            panelCatalogueDatasets.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Loads matching datasets sorted by type label, publication key and dataset key, using
        /// ordinal comparison so the order doesn't depend on culture. Each item gets its position
        /// in that order. The first dataset marked verified is selected, else the first one.
        /// </summary>
        private void RetrieveCatalogueData()
        {
            try
            {
                var list = FilteredCatalogueSummaries().OrderBy(
                       d => CatalogueDatasetItem.TypeLabel(d.Type))
                       .ThenBy(d => d.Publication.Key, StringComparer.Ordinal)
                       .ThenBy(d => d.Id.DatasetKey, StringComparer.Ordinal).ToList();
                updatingCatalogue = true;
                try
                {
                    catalogueItems = list.Select((dataset, index) => new CatalogueDatasetItem(dataset, index)).ToList();
                    listBoxDatasets.ItemsSource = catalogueItems;
                    listBoxDatasets.SelectedItem = catalogueItems.FirstOrDefault(
                        i => i.Summary.VerificationStatus == "verified")
                        ?? catalogueItems.FirstOrDefault();
                    // Each retrieval starts on a linear scale. The scale handler reaches
                    // PopulateCatalogueGraph, which returns at once under the flag; the single
                    // RenderCatalogueSelection below draws everything.
                    comboBoxHorizontalAxisScale.SelectedIndex = 0;
                }
                finally { updatingCatalogue = false; }
                RenderCatalogueSelection();
                SelectTab(tabData);
            }
            catch (Exception exception)
            {
                // A failure resets the window to its options before reporting, so no partly filled
                // table remains.
                UpdateOptions();
                MessageBox.Show(this,
                    "The experimental datasets could not be loaded.\n\n" + exception.Message,
                    "Experimental Data Viewer", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Selecting a dataset renders it, and clearing the selection renders all. A one-dataset
        /// list never stays in view-all: the code selects the item, which raises this handler again
        /// to render.
        /// </summary>
        private void DatasetSelection_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (updatingCatalogue || listBoxDatasets.Items.Count == 0)
            {
                return;
            }
            if (ViewAll && listBoxDatasets.Items.Count == 1)
            {
                listBoxDatasets.SelectedIndex = 0;
                return;
            }
            if (IsCatalogue)
            {
                RenderCatalogueSelection();
            }
            else
            {
                RenderLiteratureSelection();
            }
        }

        /// <summary>
        /// Clearing the selection makes ViewAll true, and DatasetSelection_Changed then renders
        /// every dataset.
        /// </summary>
        private void ShowAllDatasets_Click(object sender, RoutedEventArgs e)
        {
            if (linkShowAllDatasets.IsEnabled)
            {
                listBoxDatasets.SelectedItem = null;
            }
        }
        /// <summary>
        /// Rebuilds the catalogue grid and plot. Columns are recreated from the specs BuildTable
        /// returns, so earlier prediction columns vanish and must be predicted again. Previously
        /// chosen axis keys are kept when the new axes still offer them; otherwise the view's
        /// defaults apply.
        /// </summary>
        private void RenderCatalogueSelection()
        {
            shownCatalogueItems = (listBoxDatasets.SelectedItem is CatalogueDatasetItem item)
                ? new List<CatalogueDatasetItem> { item } : catalogueItems.ToList();
            // Read before the axis sources are replaced, because replacing them resets the
            // selection.
            var xKey = (comboBoxPlotX.SelectedItem as CataloguePlotAxis)?.Key;
            var yKey = (comboBoxPlotY.SelectedItem as CataloguePlotAxis)?.Key;
            var columns = ExperimentalCatalogueView.BuildTable(shownCatalogueItems, out catalogueRows);
            dataGridExperimentalData.Columns.Clear();
            predictionColumns.Clear();
            catalogueUncertaintyColumns.Clear();
            AddSourceColumn();
            dataGridExperimentalData.Columns.Add(new DataGridTextColumn
            {
                Header = "Table",
                MinWidth = 0,
                Width = DataGridLength.Auto,
                Binding = new Binding("Table")
            });
            dataGridExperimentalData.Columns.Add(new DataGridTextColumn
            {
                Header = "Row",
                MinWidth = 0,
                Width = DataGridLength.Auto,
                Binding = new Binding("SourceRow")
            });
            // With several datasets in one table, these columns tell rows apart.
            if (ViewAll)
            {
                dataGridExperimentalData.Columns.Add(new DataGridTextColumn { Header = "Property", Binding = new Binding("Property") });
                dataGridExperimentalData.Columns.Add(new DataGridTextColumn { Header = "System", Binding = new Binding("System") });
                dataGridExperimentalData.Columns.Add(new DataGridTextColumn { Header = "Phase / equilibrium", Binding = new Binding("Equilibrium") });
                dataGridExperimentalData.Columns.Add(new DataGridTextColumn { Header = "Dataset", Binding = new Binding("DatasetLabel") });
            }
            foreach (var spec in columns)
            {
                // Each cell's tooltip is bound to the same cell's Tooltip through a style on its
                // TextBlock.
                var textStyle = new Style(typeof(TextBlock));
                textStyle.Setters.Add(new Setter(ToolTipProperty,
                    new Binding("Cells[" + spec.Key + "].Tooltip")));
                var column = new DataGridTextColumn
                {
                    Header = spec.Label,
                    Binding = new Binding("Cells[" + spec.Key + "].Value")
                    {
                        Mode = BindingMode.OneWay, StringFormat = "G10",
                        TargetNullValue = ""
                    },
                    SortMemberPath = "Cells[" + spec.Key + "].Value",
                    ElementStyle = textStyle
                };
                // Spec identities that start with "u|" mark uncertainty columns. They follow the
                // Show uncertainties box and are tracked for later toggling.
                if (spec.Identity.StartsWith("u|", StringComparison.Ordinal))
                {
                    catalogueUncertaintyColumns.Add(column);
                    column.Visibility = checkBoxShowUncertainty.IsChecked == true
                        ? Visibility.Visible : Visibility.Collapsed;
                }
                dataGridExperimentalData.Columns.Add(column);
            }
            if (CatalogueType != ExperimentalDatasetType.VaporPressure &&
                shownCatalogueItems.Any(item => item.Summary.Boundary != null))
            {
                dataGridExperimentalData.Columns.Add(new DataGridTextColumn { Header = "Boundary", Binding = new Binding("Boundary") });
            }
            dataGridExperimentalData.ItemsSource = catalogueRows;
            buttonAddPredictedValues.IsEnabled = catalogueRows.Count > 0;
            ShowComparisonNote("");
            panelCatalogueDatasets.Visibility = catalogueItems.Count > 0
                ? Visibility.Visible : Visibility.Collapsed;
            linkShowAllDatasets.IsEnabled = !ViewAll && catalogueItems.Count > 1;
            checkBoxShowUncertainty.IsEnabled = catalogueUncertaintyColumns.Count > 0;
            // Axis changes happen under the flag so CatalogueAxis_Changed doesn't redraw; the
            // graph is drawn once afterwards.
            updatingCatalogue = true;
            try
            {
                var axes = ExperimentalCatalogueView.Axes(shownCatalogueItems, catalogueRows);
                comboBoxPlotX.ItemsSource = comboBoxPlotY.ItemsSource = axes;
                comboBoxPlotX.SelectedItem = axes.FirstOrDefault(a => a.Key == xKey)
                    ?? ExperimentalCatalogueView.DefaultHorizontalAxis(axes);
                comboBoxPlotY.SelectedItem = axes.FirstOrDefault(a => a.Key == yKey)
                    ?? ExperimentalCatalogueView.DefaultVerticalAxis(axes, shownCatalogueItems);
            }
            finally { updatingCatalogue = false; }
            PopulateCatalogueGraph();
        }

        private void CatalogueAxis_Changed(object sender, SelectionChangedEventArgs e)
        {
            if (IsCatalogue && !updatingCatalogue)
            {
                PopulateCatalogueGraph();
            }
        }

        private void UncertaintyColumns_Changed(object sender, RoutedEventArgs e)
        {
            foreach (var column in catalogueUncertaintyColumns)
            {
                column.Visibility = checkBoxShowUncertainty.IsChecked == true
                    ? Visibility.Visible : Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Draws one series per shown dataset from the chosen quantities. Rows are skipped and
        /// counted as omitted when either value is missing, NaN or infinite, or when the horizontal
        /// value isn't positive on a log scale. Series the user hid in the legend stay hidden after
        /// a redraw, and new datasets start visible.
        /// </summary>
        private void PopulateCatalogueGraph()
        {
            if (!IsCatalogue || updatingCatalogue)
            {
                return;
            }
            // Saves each old series' visibility by dataset id before the map is cleared.
            // Dictionary keys and values enumerate in matching order, so the zip pairs each id
            // with its own series.
            var visibility = catalogueSeries.Values.Select(i => i.Summary.Id)
                .Zip(catalogueSeries.Keys, (id, series) => new { id, visible = series.IsVisible })
                .ToDictionary(item => item.id, item => item.visible);
            catalogueSeries.Clear();
            var x = comboBoxPlotX.SelectedItem as CataloguePlotAxis;
            var y = comboBoxPlotY.SelectedItem as CataloguePlotAxis;
            if (x == null || y == null)
            {
                ClearGraph("No observations match this system and these filters.");
                return;
            }
            // One quantity against itself would only draw a diagonal, so that choice is refused.
            if (x.Key == y.Key)
            {
                ClearGraph("Choose two different quantities, or inspect the published values in Table. "
                    + "Specification bounds are shown in Table.");
                return;
            }
            var logarithmic = comboBoxHorizontalAxisScale.SelectedIndex == 1;
            var properties = shownCatalogueItems.Select(i => i.Property).Distinct().ToArray();
            var plot = new PlotModel
            {
                Title = properties.Length == 1 ? properties[0] : "Experimental observations",
                TitleFontSize = 16,
                IsLegendVisible = false
            };
            var horizontalAxis = logarithmic
                ? (Axis)new LogarithmicAxis { Base = 10 }
                : new LinearAxis();
            horizontalAxis.Position = AxisPosition.Bottom;
            horizontalAxis.Title = x.PlotLabel;
            horizontalAxis.FontSize = horizontalAxis.TitleFontSize = 13;
            plot.Axes.Add(horizontalAxis);
            plot.Axes.Add(new LinearAxis { Position = AxisPosition.Left, Title = y.PlotLabel, FontSize = 13, TitleFontSize = 13 });
            var plotted = 0;
            var rows = catalogueRows.ToLookup(r => r.Item);
            foreach (var item in shownCatalogueItems)
            {
                var points = new List<CatalogueScatterItem>();
                foreach (var row in rows[item])
                {
                    var horizontal = x.Value(row);
                    var vertical = y.Value(row);
                    if (horizontal.HasValue && vertical.HasValue
                        && !double.IsNaN(horizontal.Value) && !double.IsInfinity(horizontal.Value)
                        && !double.IsNaN(vertical.Value) && !double.IsInfinity(vertical.Value)
                        && (!logarithmic || horizontal.Value > 0))
                    {
                        points.Add(new CatalogueScatterItem
                        {
                            X = horizontal.Value,
                            Y = vertical.Value,
                            TrackerText = item.Summary.Table + " · " + item.Summary.Id.DatasetKey
                                + " · raw row " + row.SourceRow + "\n" + item.Property + " · "
                                + item.System + " · " + item.Equilibrium
                                + "\nOrigins: " + (x.Column(row)?.Origin ?? "unspecified") + " / "
                                + (y.Column(row)?.Origin ?? "unspecified")
                        });
                    }
                }
                if (points.Count == 0)
                {
                    continue;
                }
                // SVE datasets use triangles and others circles, and the legend template reads the
                // same marker type. Hues step by 0.61803398875 per ColourIndex modulo 1: indices
                // 0, 1, 2 and 3 give 0, 0.618, 0.236 and 0.854.
                var series = new ScatterSeries
                {
                    Title = item.Title + " · " + item.Equilibrium + " · " + item.Summary.Id.DatasetKey,
                    MarkerType = item.Equilibrium == "SVE"
                        ? MarkerType.Triangle : MarkerType.Circle,
                    MarkerSize = 3,
                    MarkerFill = OxyColor.FromHsv(
                        (item.ColourIndex * 0.61803398875) % 1.0, 0.75, 0.8),
                    ItemsSource = points,
                    DataFieldX = "X", DataFieldY = "Y",
                    TrackerFormatString = "{0}\n{TrackerText}\n{1}: {2:G10}\n{3}: {4:G10}"
                    ,IsVisible = !(visibility.TryGetValue(item.Summary.Id, out var visible) && !visible)
                };
                plotted += points.Count;
                plot.Series.Add(series);
                catalogueSeries.Add(series, item);
            }
            // Example: 120 rows with 95 plotted gives "95 of 120 observations…" and "25 omitted".
            textCataloguePlotNote.Text = plotted + " of " + catalogueRows.Count
                + " observations have coordinates for these axes. "
                + (catalogueRows.Count - plotted) + " omitted for missing coordinates"
                + (logarithmic ? " or non-positive horizontal values" : "") + ". "
                + "Points show published values; conditions may vary. "
                + "Specification bounds are shown in Table."
                + (shownCatalogueItems.All(
                      i => CatalogueDatasetItem.IsBinarySleSve(i.Summary))
                    ? " Circles: SLE; triangles: SVE. Fluid fractions use the liquid or vapor phase."
                    : "");
            if (plotted == 0)
            {
                ClearGraph("No valid observations for these axes. Choose other coordinates or a linear horizontal scale.");
                return;
            }
            ShowGraph(plot);
        }

        /// <summary>
        /// Table links carry their row as DataContext. Legend links don't, so their key is matched
        /// against the retrieved datasets' source keys. A source without a citation opens nothing.
        /// </summary>
        private void OpenCatalogueSource(Hyperlink link)
        {
            var key = link.NavigateUri?.OriginalString;
            var source = (link.DataContext as CatalogueTableRow)?.SourceInfo
                ?? catalogueItems.FirstOrDefault(i => i.SourceInfo.SourceKey == key)?.SourceInfo;
            if (source?.HasCitation == true)
            {
                new SourceCitationWindow(source) { Owner = this }.ShowDialog();
            }
        }

        /// <summary>
        /// Literature modes are identified by reference to the XAML items, not by label.
        /// </summary>
        private bool IsSfe { get { return comboBoxDataType.SelectedItem == solidSolubilityType; } }
        private const string SimpleHydrate = "Simple";
        private bool IsHydrate { get { return comboBoxDataType.SelectedItem == hydrateEquilibriumType; } }
        private bool IsSimpleHydrate { get { return IsHydrate && Equals(comboBoxSystemType.SelectedItem, SimpleHydrate); } }
        /// <summary>
        /// Literature retrieval and prediction go through the private viewer's tuning calculator.
        /// </summary>
        private Tuning.Calculator Calculator { get { return viewer.TuningCalculator; } }
        internal event EventHandler TuneModelParametersRequested;
        /// <summary>
        /// The window's own calculator: components, mixture and units for predictions are set on
        /// this instance, while the owner's controller is only read.
        /// </summary>
        private readonly TFCalculator viewer = new TFCalculator(null,null);
        private readonly List<DataGridColumn> predictionColumns = new List<DataGridColumn>();
        /// <summary>
        /// A snapshot of every solid solubility row from the last retrieval; the shared table is
        /// refilled from it whenever the dataset selection changes.
        /// </summary>
        private TuningData[] sfeLiteratureRows = Array.Empty<TuningData>();
        /// <summary>
        /// Every hydrate row from the last retrieval, filtered per selected dataset.
        /// </summary>
        private HydrateTableRow[] hydrateLiteratureRows = Array.Empty<HydrateTableRow>();
        /// <summary>
        /// Sets defaults and fills the selectors for solid solubility before the SelectionChanged
        /// handlers are attached, so those first programmatic selections don't run
        /// Options_SelectionChanged. The window opens on the overview.
        /// </summary>
        public ExperimentalDataWindow(TFCalculator controller)
        {
            this.controller = controller;
            InitializeComponent();
            // Written in the current culture so TryReadFraction reads it back on its first
            // attempt.
            textModelWater.Text = (0.5).ToString(CultureInfo.CurrentCulture);
            comboBoxDataType.SelectedItem = solidSolubilityType;
            UpdateSystemTypes();
            UpdateComponentLists(true);
            comboBoxDataType.SelectionChanged += Options_SelectionChanged;
            comboBoxSystemType.SelectionChanged += Options_SelectionChanged;
            comboBoxComponent1.SelectionChanged += Options_SelectionChanged;
            comboBoxComponent2.SelectionChanged += Options_SelectionChanged;
            textModelWater.TextChanged += HydrateModelInput_Changed;
            comboBoxHorizontalAxisScale.SelectionChanged += HorizontalAxisScale_SelectionChanged;
            comboBoxEquilibriumKind.SelectionChanged += Options_SelectionChanged;
            comboBoxPlotX.SelectionChanged += CatalogueAxis_Changed;
            comboBoxPlotY.SelectionChanged += CatalogueAxis_Changed;
            PopulateAvailableData();
            UpdateOptions();
        }

        /// <summary>
        /// The last table or graph tab shown, used by the navigation link to return from the
        /// overview; null hides the link.
        /// </summary>
        private TabItem lastResultsTab;

        /// <summary>
        /// Tab headers are collapsed in XAML, so tabs change only here. The method also keeps the
        /// navigation label, the Table and Graph buttons, the catalogue panel, the uncertainty box
        /// and the copy button in line with the tab.
        /// </summary>
        private void SelectTab(TabItem tab)
        {
            tabControl.SelectedItem = tab;
            var resultTab = tab != tabOptions;
            if (resultTab)
            {
                lastResultsTab = tab;
            }

            resultsNavigation.Visibility = lastResultsTab == null ? Visibility.Collapsed : Visibility.Visible;
            resultsNavigationLabel.Text = resultTab ? "Back to overview" : "Back to results";
            gridNavigation.Visibility = resultTab ? Visibility.Visible : Visibility.Collapsed;
            panelCatalogueMode.Visibility = resultTab ? Visibility.Visible : Visibility.Collapsed;
            checkBoxShowUncertainty.Visibility =
                tab == tabData && IsCatalogue ? Visibility.Visible : Visibility.Collapsed;
            buttonData.Deselect();
            buttonGraph.Deselect();
            if (tab == tabGraph)
            {
                buttonGraph.Select();
            }
            else if (resultTab)
            {
                buttonData.Select();
            }
            buttonCopy.Visibility = (tab == tabData || tab == tabGraph) ? Visibility.Visible : Visibility.Collapsed;
            UpdateCopyButton();
        }
        /// <summary>
        /// Copy is enabled only for a table with rows or a graph with a model, on the tab in view.
        /// </summary>
        private void UpdateCopyButton()
        {
            buttonCopy.IsEnabled = (tabData.IsSelected && dataGridExperimentalData.HasItems)
                || (tabGraph.IsSelected && plotViewExperimentalData.Model != null);
        }
        /// <summary>
        /// Raised while selectors are refilled in code, so Options_SelectionChanged ignores the
        /// events those assignments raise.
        /// </summary>
        private bool updatingComponents = false;
        /// <summary>
        /// Set when the user picks a second component. The first list is then narrowed to that
        /// component's partners until a reset or Choose a new pair.
        /// </summary>
        private bool firstComponentFiltered;
        /// <summary>
        /// A data type or system change resets the partner filter and the selections; a component
        /// change keeps current choices where possible. Every path ends in UpdateOptions, which
        /// discards retrieved results.
        /// </summary>
        private void Options_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (updatingComponents) { return; }
            if (sender == comboBoxDataType) { UpdateSystemTypes(); firstComponentFiltered = false; UpdateComponentLists(true); }
            else if (sender == comboBoxSystemType) { firstComponentFiltered = false; UpdateComponentLists(true); }
            else if (sender == comboBoxComponent1 || sender == comboBoxComponent2) { if (sender == comboBoxComponent2) { firstComponentFiltered = comboBoxComponent2.SelectedItem != null; } UpdateComponentLists(false); }
            UpdateOptions();
            // Solid solubility starts on a logarithmic scale. UpdateOptions has already cleared
            // the graph, so the scale handler finds no plot to change.
            if (sender == comboBoxDataType && IsSfe) { comboBoxHorizontalAxisScale.SelectedIndex = 1; }
        }
        /// <summary>
        /// Hydrates always offer Simple and Binary, catalogue types offer the system sizes present,
        /// and solid solubility offers none. The first label is selected; the selector shows only
        /// with more than one.
        /// </summary>
        private void UpdateSystemTypes()
        {
            updatingComponents=true;
            try {
                var labels = IsHydrate ? new[] { SimpleHydrate, "Binary" }
                    : IsCatalogue ? CatalogueSystemTypes() : Array.Empty<string>();
                comboBoxSystemType.ItemsSource = labels;
                comboBoxSystemType.SelectedIndex = labels.Length > 0 ? 0 : -1;
                labelSystemType.Visibility = comboBoxSystemType.Visibility = labels.Length > 1
                    ? Visibility.Visible : Visibility.Collapsed;
            } finally { updatingComponents=false; }
        }
        /// <summary>
        /// Drops the partner filter so the first list offers every component again. Current choices
        /// are kept where still listed, phases are left as they are, and the first list opens for a
        /// new pick.
        /// </summary>
        private void NewPair_Click(object sender, RoutedEventArgs e)
        {
            firstComponentFiltered = false;
            UpdateComponentLists(false, false);
            comboBoxComponent1.Focus(); comboBoxComponent1.IsDropDownOpen = true;
        }
        /// <summary>
        /// Catalogue lists hold plain strings, so no display path is set; other modes list built-in
        /// components shown by Name. Early returns inside the try still clear the flag in finally.
        /// </summary>
        private void UpdateComponentLists(bool resetSelection, bool updatePhaseChoices = true)
        {
            updatingComponents=true;
            try {
                comboBoxComponent1.DisplayMemberPath = comboBoxComponent2.DisplayMemberPath = IsCatalogue ? "" : "Name";
                if (IsCatalogue) { UpdateCatalogueComponents(resetSelection, updatePhaseChoices); return; }
                // Solvents fill the first list, and the second holds the solutes for the chosen
                // solvent.
                if (IsSfe) { UpdateComponentChoices(Calculator.SfeLiteratureSolvents, Calculator.SfeLiteratureSolutes, resetSelection); return; }
                if (IsSimpleHydrate)
                {
                    // Only built-in components named in simple hydrate data are offered, in
                    // built-in order.
                    var names = new HashSet<string>(HydrateDataCatalogue.GetSimpleComponentNames());
                    UpdateComponentChoices(BuiltinComponent.Items.Where(c => names.Contains(c.Name)), null, resetSelection);
                    return;
                }
                // Binary pairs are mapped by name to built-in components; FindPairPartners drops
                // any pair with a null side.
                var pairs = HydrateDataCatalogue.GetBinaryComponentPairs()
                    .Select(p => (BuiltinComponent.FromName(p.Item1), BuiltinComponent.FromName(p.Item2)));
                var partners = FindPairPartners(pairs);
                var available = BuiltinComponent.Items.Where(partners.Contains);
                UpdateComponentChoices(available, c => partners[c], resetSelection);
            } finally { updatingComponents=false; }
        }
        /// <summary>
        /// Fills both selectors, keeping earlier choices still offered and otherwise taking the
        /// first entry. With a partner function, the second list holds partners of the first
        /// choice; without one it is empty. When the filter is on and a second choice exists, the
        /// first list holds only that choice's partners, and the new-pair link shows.
        /// </summary>
        private void UpdateComponentChoices<T>(IEnumerable<T> available, Func<T,IEnumerable<T>> partners, bool resetSelection) where T:class
        {
            var firstSelection = resetSelection ? null : comboBoxComponent1.SelectedItem as T;
            var secondSelection = resetSelection ? null : comboBoxComponent2.SelectedItem as T;
            var filteredFirst = firstComponentFiltered && partners!=null && secondSelection!=null;
            // With pairs (A,B) and (A,C), picking C second makes the first list [A]; without the
            // filter it lists A, B and C. The first list keeps only entries that have the second
            // choice among their partners, so solvents stay solvents.
            var first = filteredFirst ? available.Where(c => partners(c).Contains(secondSelection)).ToArray() : available.ToArray();
            comboBoxComponent1.ItemsSource = first;
            firstSelection=first.Contains(firstSelection)?firstSelection:first.FirstOrDefault();
            comboBoxComponent1.SelectedItem=firstSelection;
            var second=partners!=null && firstSelection!=null ? partners(firstSelection).ToArray() : Array.Empty<T>();
            comboBoxComponent2.ItemsSource=second;
            comboBoxComponent2.SelectedItem=second.Contains(secondSelection)?secondSelection:second.FirstOrDefault();
            textNewPair.Visibility=filteredFirst ? Visibility.Visible : Visibility.Collapsed;
        }
        /// <summary>
        /// Drops pairs with a null side and self-pairs, then adds both orientations and removes
        /// duplicates. So (x,y) plus (y,x) gives x→[y] and y→[x], each partner listed once in order
        /// of first appearance.
        /// </summary>
        private static ILookup<T,T> FindPairPartners<T>(IEnumerable<(T,T)> pairs) where T:class
        {
            return pairs.Where(pair=>pair.Item1!=null && pair.Item2!=null && !Equals(pair.Item1,pair.Item2))
                .SelectMany(pair=>new[]{pair,(pair.Item2,pair.Item1)}).Distinct()
                .ToLookup(pair=>pair.Item1,pair=>pair.Item2);
        }
        /// <summary>
        /// Aligns every control with the current filters and discards retrieved data: solid
        /// solubility rows, hydrate rows, grid columns and predictions. It returns to the overview
        /// with an empty graph, and Retrieve Data must be pressed again.
        /// </summary>
        private void UpdateOptions()
        {
            panelHorizontalAxisScale.Visibility = IsSfe || IsCatalogue ? Visibility.Visible : Visibility.Collapsed;
            // The second selector shows for binary hydrate, binary catalogue or solid solubility.
            var binary=IsHydrate && !IsSimpleHydrate || IsBinaryCatalogue;
            labelComponent1.Content = IsSfe ? "Solvent" : binary ? "Component 1" : "Component";
            labelComponent2.Content = IsSfe ? "Solute" : "Component 2";
            labelComponent2.Visibility=comboBoxComponent2.Visibility=IsSfe || binary ? Visibility.Visible : Visibility.Collapsed;
            Calculator.SfeDataTable.Clear();
            sfeLiteratureRows = Array.Empty<TuningData>();
            hydrateLiteratureRows = Array.Empty<HydrateTableRow>();
            dataGridExperimentalData.ItemsSource = null;
            dataGridExperimentalData.Columns.Clear();
            predictionColumns.Clear();
            buttonAddPredictedValues.IsEnabled = false;
            panelHydrateModelFeed.Visibility = IsHydrate ? Visibility.Visible : Visibility.Collapsed;
            ShowComparisonNote("");
            ConfigureCatalogueMode();
            // Cleared before SelectTab so the back-to-results link stays hidden until new results
            // exist.
            lastResultsTab = null;
            SelectTab(tabOptions);
            ClearGraph("Choose filters in the sidebar, then select Retrieve Data to display the graph.");
        }
        /// <summary>
        /// Literature modes need one component for simple hydrates and two different ones
        /// otherwise. The window is then reset, the pair is set on the calculator, and the owner's
        /// units are copied so columns, plots and predictions use them.
        /// </summary>
        private void ButtonRetrieveData_Click(object sender, RoutedEventArgs e)
        {
            if (IsCatalogue)
            {
                RetrieveCatalogueData();
                return;
            }
            var component1 = comboBoxComponent1.SelectedItem as BuiltinComponent;
            var component2 = comboBoxComponent2.SelectedItem as BuiltinComponent;
            if (component1 == null || (!IsSimpleHydrate && (component2 == null || component1 == component2))) { MessageBox.Show(this, IsSimpleHydrate ? "Please select a component." : "Please select two different components.", "Experimental Data Viewer", MessageBoxButton.OK, MessageBoxImage.Information); return; }
            UpdateOptions();
            Calculator.Component1 = component1;
            Calculator.Component2 = component2;
            viewer.UserUnits.TemperatureUnit = controller.UserUnits.TemperatureUnit;
            viewer.UserUnits.PressureUnit = controller.UserUnits.PressureUnit;
            viewer.UserUnits.CompositionUnit = controller.UserUnits.CompositionUnit;
            if (!IsSfe) { RetrieveHydrateData(component1,component2); return; }
            // If no literature data exist for the pair, the calculator's messages are shown
            // instead.
            if (!Calculator.SfeLiteratureDataAvailable) { Misc.ProcessMessages(viewer.Messages); return; }
            Calculator.AddSfeLiteratureData();
            // A snapshot is kept because RenderLiteratureSelection clears and refills the table
            // for each dataset choice.
            sfeLiteratureRows = Calculator.SfeDataTable.Items.ToArray();
            PopulateSfeColumns();
            dataGridExperimentalData.ItemsSource = Calculator.SfeDataTable.Items;
            PopulateLiteratureDatasets(sfeLiteratureRows.Select(row =>
                (row.DataSource, row.SourceLabel, row.SolubilityPhase)), "Solid solubility\n" + component2.Name + " in " + component1.Name);
            SelectTab(tabData);
        }
        /// <summary>
        /// Relies on the caller's UpdateOptions having cleared the grid. Records arrive in the
        /// user's units. With no records, the columns remain, the window stays on the overview and
        /// a message explains why.
        /// </summary>
        private void RetrieveHydrateData(BuiltinComponent component1,BuiltinComponent component2)
        {
            var records=IsSimpleHydrate
                ?HydrateDataCatalogue.GetSimple(component1,viewer.UserUnits)
                :HydrateDataCatalogue.GetBinary(component1,component2,viewer.UserUnits);
            AddSourceColumn();
            AddColumn(viewer.UserUnits.TemperatureHeader,"Temperature",false);
            AddColumn(viewer.UserUnits.PressureHeader,"Pressure",false);
            if (!IsSimpleHydrate)
            {
                AddColumn(component1.Name + " fraction / " + viewer.UserUnits.CompositionUnit,"Composition1",false);
                AddColumn(component2.Name + " fraction / " + viewer.UserUnits.CompositionUnit,"Composition2",false);
            }
            hydrateLiteratureRows=records.Select(row=>new HydrateTableRow(row)).ToArray();
            if (records.Count>0)
            {
                var label=IsSimpleHydrate?component1.Name:component1.Name+" + "+component2.Name;
                PopulateLiteratureDatasets(hydrateLiteratureRows.Select(row=>(row.DataSource,row.SourceLabel,(string)null)),"Hydrate equilibrium\n"+label);
                SelectTab(tabData);
            }else{MessageBox.Show(this,"No hydrate equilibrium data are available for the selected components.","Experimental Data Viewer",MessageBoxButton.OK,MessageBoxImage.Information);}
        }
        /// <summary>
        /// Groups rows by source key, sorted ordinally. The label falls back to the key when the
        /// source text is blank, "Details" or "-", and to "Unknown source" when the key is null. A
        /// phase from the group's first row is appended. A single dataset is selected; several
        /// leave view-all.
        /// </summary>
        private void PopulateLiteratureDatasets(IEnumerable<(string Key,string Source,string Phase)>rows,string description)
        {
            var items=rows.GroupBy(row=>row.Key,StringComparer.Ordinal).OrderBy(group=>group.Key,StringComparer.Ordinal).Select(group=>{
                var first=group.First();var source=first.Source;
                if(String.IsNullOrWhiteSpace(source) || source=="Details" || source=="-"){source=group.Key ?? "Unknown source";}
                if(first.Phase!=null){source+=" ("+first.Phase+")";}
                return new LiteratureDatasetItem(group.Key,source,description,group.Count(),DataSourceReference(group.Key));
            }).ToArray();
            // Filled under the flag so DatasetSelection_Changed doesn't render; the render below
            // runs once.
            updatingCatalogue=true;
            try{listBoxDatasets.ItemsSource=items;listBoxDatasets.SelectedIndex=items.Length==1?0:-1;}
            finally{updatingCatalogue=false;}
            panelCatalogueDatasets.Visibility=items.Length>0?Visibility.Visible:Visibility.Collapsed;
            RenderLiteratureSelection();
        }
        /// <summary>
        /// Shows the selected literature dataset, or all rows, in table and graph. Solid solubility
        /// refills the shared table and hides earlier prediction columns, and hydrate mode removes
        /// comparison columns, so predictions must be requested again.
        /// </summary>
        private void RenderLiteratureSelection()
        {
            var selected=listBoxDatasets.SelectedItem as LiteratureDatasetItem;
            int count;
            if(IsSfe)
            {
                var table=Calculator.SfeDataTable;table.Clear();
                foreach(var row in sfeLiteratureRows.Where(row=>selected==null || row.DataSource==selected.SourceKey))table.Add(row);
                foreach(var column in predictionColumns)column.Visibility=Visibility.Collapsed;count=table.Items.Count;PopulateSfeGraph();
            }
            else
            {
                ClearComparisonColumns();
                ShowComparisonNote("");
                var rows=hydrateLiteratureRows.Where(row=>selected==null || row.DataSource==selected.SourceKey).ToList();
                dataGridExperimentalData.ItemsSource=rows;count=rows.Count;
                PopulateHydrateGraph(rows.Select(row=>row.Measurement));
            }
            // Show all is active only when one of several datasets is selected.
            buttonAddPredictedValues.IsEnabled=count>0;linkShowAllDatasets.IsEnabled=selected!=null && listBoxDatasets.Items.Count>1;UpdateCopyButton();
        }
        /// <summary>
        /// Replaces the graph and legend with a message whenever there is nothing to plot.
        /// </summary>
        private void ClearGraph(string message)
        {
            plotViewExperimentalData.Model = null;
            plotViewExperimentalData.Visibility = Visibility.Collapsed;
            itemsDatasetLegend.ItemsSource = null;
            panelDatasetLegend.Visibility = Visibility.Collapsed;
            textGraphMessage.Text = message; textGraphMessage.Visibility = Visibility.Visible; UpdateCopyButton();
        }
        /// <summary>
        /// Plots temperature against solute fraction, one series per source. Rows need a positive,
        /// finite fraction and a finite temperature; the positive test also excludes NaN and keeps
        /// the log scale valid. Series are titled by source key so the legend can look up
        /// references.
        /// </summary>
        private void PopulateSfeGraph()
        {
            var plot=new PlotModel{Title="Experimental SFE: "+Calculator.Component2.Name+" in "+Calculator.Component1.Name,TitleFontSize=16,IsLegendVisible=false};
            plot.Axes.Add(CreateSfeHorizontalAxis());
            plot.Axes.Add(new LinearAxis{Position=AxisPosition.Left,Title="Experimental Temperature / "+viewer.UserUnits.TemperatureUnit.ShortName,TitleFontSize=14,FontSize=14});
            var groups=Calculator.SfeDataTable.Items.Where(row=>row.LiquidComposition2>0 && !double.IsInfinity(row.LiquidComposition2) && !double.IsNaN(row.Temperature) && !double.IsInfinity(row.Temperature))
                .GroupBy(row=>row.DataSource ?? "Unknown source").OrderBy(group=>group.Key,StringComparer.Ordinal);
            var index=0;
            foreach(var group in groups)
            {
                var series=new ScatterSeries{Title=group.Key,MarkerType=MarkerType.Circle,MarkerSize=3,MarkerFill=OxyColor.FromHsv((index++ * 0.61803398875) % 1.0,0.75,0.8)};
                foreach(var row in group)series.Points.Add(new ScatterPoint(row.LiquidComposition2,row.Temperature));plot.Series.Add(series);
            }
            if(plot.Series.Count==0){ClearGraph("No positive solute concentrations with valid temperatures are available to plot.");return;}
            ShowGraph(plot);
        }
        /// <summary>
        /// Index 1 is the logarithmic choice, in base 10.
        /// </summary>
        private Axis CreateSfeHorizontalAxis()
        {
            Axis axis=comboBoxHorizontalAxisScale.SelectedIndex==1
                ?new LogarithmicAxis{Base=10}
                :(Axis)new LinearAxis();
            axis.Position=AxisPosition.Bottom;
            axis.Title="Solute Fraction ("+viewer.UserUnits.CompositionUnit.ShortName+")";
            axis.TitleFontSize=axis.FontSize=14;
            return axis;
        }
        /// <summary>
        /// Catalogue graphs are rebuilt, because the log scale changes which points qualify. Solid
        /// solubility graphs only swap the horizontal axis, which must sit at index 0 as
        /// PopulateSfeGraph adds it first; their points are already positive. Hydrate graphs are
        /// unaffected.
        /// </summary>
        private void HorizontalAxisScale_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (IsCatalogue) { PopulateCatalogueGraph(); return; }
            var plot = plotViewExperimentalData.Model;
            if (!IsSfe || plot == null)
            {
                return;
            }
            plot.Axes.RemoveAt(0);
            plot.Axes.Insert(0, CreateSfeHorizontalAxis());
            plotViewExperimentalData.InvalidatePlot(true);
        }
        /// <summary>
        /// Only rows with finite temperature and pressure are plotted, one series per source.
        /// </summary>
        private void PopulateHydrateGraph(IEnumerable<HydrateData> rows)
        {
            var species=IsSimpleHydrate?Calculator.Component1.Name:Calculator.Component1.Name+" + "+Calculator.Component2.Name;
            var plot=new PlotModel{Title="Hydrate equilibrium: "+species,TitleFontSize=16,IsLegendVisible=false};
            plot.Axes.Add(new LinearAxis{Position=AxisPosition.Bottom,Title="Temperature / "+viewer.UserUnits.TemperatureUnit.ShortName,TitleFontSize=14,FontSize=14});
            plot.Axes.Add(new LinearAxis{Position=AxisPosition.Left,Title="Pressure / "+viewer.UserUnits.PressureUnit.ShortName,TitleFontSize=14,FontSize=14});
            var groups=rows.Where(row=>!double.IsNaN(row.Temperature) && !double.IsInfinity(row.Temperature) && !double.IsNaN(row.Pressure) && !double.IsInfinity(row.Pressure))
                .GroupBy(row=>row.DataSource).OrderBy(group=>group.Key,StringComparer.Ordinal);
            var index=0;
            foreach(var group in groups)
            {
                var series=new ScatterSeries{Title=group.Key,MarkerType=MarkerType.Circle,MarkerSize=3,MarkerFill=OxyColor.FromHsv((index++ * 0.61803398875) % 1.0,0.75,0.8)};
                foreach(var row in group)series.Points.Add(new ScatterPoint(row.Temperature,row.Pressure));plot.Series.Add(series);
            }
            if(plot.Series.Count==0){ClearGraph("No hydrate data with both temperature and pressure are available to plot.");return;}
            ShowGraph(plot);
        }
        private string DataSourceReference(string key)=>IsSfe?Calculator.DataSourceReference(key):HydrateDataCatalogue.DataSourceReference(key);
        /// <summary>
        /// Shows the plot with a side legend in which each series can be hidden and its reference
        /// opened. The legend placement set here takes effect only when ExportPlotWithLegend turns
        /// the plot's own legend on for copying.
        /// </summary>
        private void ShowGraph(PlotModel plot)
        {
            plot.LegendPlacement = LegendPlacement.Outside;
            plot.LegendPosition = LegendPosition.BottomCenter;
            plot.LegendOrientation = LegendOrientation.Horizontal;
            plotViewExperimentalData.Model = plot;
            plotViewExperimentalData.Visibility = Visibility.Visible;
            // Catalogue series found in catalogueSeries use their dataset's source key and
            // citation flag; other series use their title as the key and have a reference when
            // DataSourceReference returns one.
            var items = plot.Series.Cast<ScatterSeries>()
                .Select(series =>
                {
                    catalogueSeries.TryGetValue(series, out var dataset);
                    return new
                    {
                        Series = series,
                        Key = dataset?.SourceInfo.SourceKey ?? series.Title,
                        Label = series.Title,
                        IsVapor = series.MarkerType == MarkerType.Triangle,
                        MarkerBrush = new System.Windows.Media.SolidColorBrush(
                            System.Windows.Media.Color.FromArgb(series.MarkerFill.A,
                                series.MarkerFill.R, series.MarkerFill.G, series.MarkerFill.B)),
                        HasReference = dataset?.SourceInfo.HasCitation
                            ?? DataSourceReference(series.Title) != null
                    };
                })
                .ToList();
            itemsDatasetLegend.ItemsSource = items;
            panelDatasetLegend.Visibility = items.Count > 0
                ? Visibility.Visible : Visibility.Collapsed;
            textGraphMessage.Visibility = Visibility.Collapsed; UpdateCopyButton();
        }

        /// <summary>
        /// The legend box binds two-way to Series.IsVisible, and changing that property doesn't
        /// redraw the plot, so it is invalidated here.
        /// </summary>
        private void PlotDatasetVisibility_SourceUpdated(object sender,
            DataTransferEventArgs e)
        {
            plotViewExperimentalData.InvalidatePlot(true);
        }

        /// <summary>
        /// Measured columns come first, then four predicted and residual columns that stay hidden
        /// until predictions run.
        /// </summary>
        private void PopulateSfeColumns()
        {
            dataGridExperimentalData.Columns.Clear();
            predictionColumns.Clear();
            AddSourceColumn();
            AddColumn(viewer.UserUnits.TemperatureHeader, "Temperature");
            AddColumn(viewer.UserUnits.PressureHeader, "Pressure");
            AddColumn(Calculator.Component1.Name + " Fraction / " + viewer.UserUnits.CompositionUnit, "LiquidComposition1");
            AddColumn(Calculator.Component2.Name + " Fraction / " + viewer.UserUnits.CompositionUnit, "LiquidComposition2");
            AddColumn("Predicted temperature / " + viewer.UserUnits.TemperatureUnit, "CalculatedTemperature", true);
            AddColumn("Temperature residual / " + viewer.UserUnits.TemperatureUnit, "TemperatureResidual", true);
            AddColumn("Predicted solubility / " + viewer.UserUnits.CompositionUnit, "CalculatedSolubility", true);
            AddColumn("Solubility residual / " + viewer.UserUnits.CompositionUnit, "SolubilityResidual", true);
        }
        /// <summary>
        /// The link target is the source key for catalogue rows or the data source otherwise, while
        /// the label is displayed and copied to the clipboard. Every link click reaches
        /// HyperlinkSource_Click through the element style.
        /// </summary>
        private void AddSourceColumn()
        {
            var column=new DataGridHyperlinkColumn{Header="Source",MinWidth=0,Width=DataGridLength.Auto,Binding=new Binding(IsCatalogue?"SourceKey":"DataSource"){Mode=BindingMode.OneWay},ContentBinding=new Binding("SourceLabel"){Mode=BindingMode.OneWay},ClipboardContentBinding=new Binding("SourceLabel")};
            var style=new Style(typeof(TextBlock));style.Setters.Add(new Setter(TextBlock.TextWrappingProperty,TextWrapping.Wrap));
            style.Setters.Add(new EventSetter(Hyperlink.ClickEvent,new RoutedEventHandler(HyperlinkSource_Click)));column.ElementStyle=style;dataGridExperimentalData.Columns.Add(column);
        }
        /// <summary>
        /// The number converter depends on the mode; prediction columns start hidden and are
        /// tracked in predictionColumns.
        /// </summary>
        private void AddColumn(string header, string property, bool prediction = false)
        {
            var column = new DataGridTextColumn { Header = header };
            column.Binding = new Binding(property) { Mode = BindingMode.OneWay, Converter = IsSfe ? new DoubleDisplayConverter() : (IValueConverter)new Converters.DoubleConverter() };
            column.Visibility = prediction ? Visibility.Collapsed : Visibility.Visible;
            dataGridExperimentalData.Columns.Add(column);
            if (prediction) { predictionColumns.Add(column); }
        }
        /// <summary>
        /// Prepares the private calculator on the UI thread with the owner's models and automatic
        /// selection off, plus a 0.5/0.5 mixture of the selected pair. It also takes the owner's
        /// property overrides and rebuilds the interaction overrides as new coefficient objects.
        /// BeforeAsync pairs with AfterAsync in the completion step.
        /// </summary>
        private void PreparePrediction()
        {
            viewer.UserModels.AutomaticModelSelection = false;viewer.UserModels.CopyFrom(controller.UserModels);
            viewer.UserMixture.Clear();viewer.UserMixture.AddComponent(Calculator.Component1,0.5,true);viewer.UserMixture.AddComponent(Calculator.Component2,0.5,true);viewer.UserMixture.CompleteAdding();
            viewer.UserMixture.ComponentPropertyOverrides.Clear();
            foreach(var model in controller.UserMixture.ComponentPropertyOverrides)viewer.UserMixture.ComponentPropertyOverrides.Add(model.Key,model.Value);
            viewer.UserMixture.CubicBipSfe.Overrides.Clear();
            foreach(var bip in controller.UserMixture.CubicBipSfe.Overrides)viewer.UserMixture.CubicBipSfe.Overrides.Add(bip.Key,new BipCoefficients(bip.Value));Calculator.BeforeAsync();
        }
        /// <summary>
        /// Hydrate and catalogue comparisons go to CompareDisplayedRows. If no solid solubility row
        /// has prediction inputs, predictions are set to NaN and the columns are shown without a
        /// calculation.
        /// </summary>
        private void ButtonAddPredictedValues_Click(object sender, RoutedEventArgs e)
        {
            if(!IsSfe){CompareDisplayedRows();return;}
            var table=Calculator.SfeDataTable;
            if(table.Items.Count==0)return;
            if(!table.Items.Any(row=>row.HasSfePredictionInputs))
            {
                foreach(var row in table.Items){row.CalculatedTemperature=row.CalculatedSolubility=double.NaN;}
                foreach(var column in predictionColumns)column.Visibility=Visibility.Visible;
                return;
            }
            PreparePrediction();
            RunPrediction((s,args)=>
            {
                // Thrown on the worker, so RunPrediction receives it as the run's error and shows
                // its message.
                if(!viewer.TrySetDllUserFeed(false))throw new InvalidOperationException("The prediction models could not be initialized.");
                viewer.UserMixture.CubicBipSfe.Refresh();Calculator.SfeDataTable.CalculateTemperature(s,args);
                if(!args.Cancel)Calculator.SfeDataTable.CalculateSolubility(s,args);
            },(success)=>
            {
                // Runs after success, cancel and error alike, so the calculator always leaves its
                // async state.
                Calculator.AfterAsync();
                // A failed or cancelled run leaves no partial predictions: values become NaN and
                // the columns are hidden.
                if(!success)foreach(var row in table.Items){row.CalculatedTemperature=row.CalculatedSolubility=double.NaN;}
                foreach(var column in predictionColumns)column.Visibility=success?Visibility.Visible:Visibility.Collapsed;
                Misc.ProcessMessages(viewer.Messages);
            });
        }
        /// <summary>
        /// Blocks on a modal progress window while a BackgroundWorker runs the calculation,
        /// starting once the window has loaded. Closing the window early only requests cancellation
        /// and keeps it open until the worker ends. Completion closes the window, passes true only
        /// when the run was neither cancelled nor failed, then shows any error.
        /// </summary>
        private void RunPrediction(DoWorkEventHandler calculate,Action<bool> complete)
        {
            var worker=new BackgroundWorker{WorkerReportsProgress=true,WorkerSupportsCancellation=true};
            var progress=new CalculationProgressWindow{Owner=this};
            progress.AttachWorker(worker);
            var finished=false;
            progress.Closing+=(s,args)=>{if(!finished){worker.CancelAsync();args.Cancel=true;}};
            worker.ProgressChanged+=progress.ProgressChanged;
            worker.DoWork+=calculate;
            worker.RunWorkerCompleted+=(s,args)=>{finished=true;progress.Close();complete(!args.Cancelled && args.Error==null);
                if(args.Error!=null)MessageBox.Show(this,args.Error.Message,"Experimental Data Viewer",MessageBoxButton.OK,MessageBoxImage.Error);worker.Dispose();};
            progress.Loaded+=(s,args)=>worker.RunWorkerAsync();
            progress.ShowDialog();
        }
        /// <summary>
        /// Copies the graph as an image with its legend, or the whole table with headers. The
        /// user's row selection is restored afterwards even if copying throws.
        /// </summary>
        private void ButtonCopy_Click(object sender, RoutedEventArgs e)
        {
            if (tabGraph.IsSelected && plotViewExperimentalData.Model is PlotModel plot)
            {
                Clipboard.SetImage(ExportPlotWithLegend(plot));
                Misc.ProcessMessage(new CopiedToClipboard());
                return;
            }
            if (!tabData.IsSelected || !dataGridExperimentalData.HasItems) { return; }
            var selected = dataGridExperimentalData.SelectedItems.Cast<object>().ToArray();
            try
            {
                dataGridExperimentalData.SelectAll();
                ApplicationCommands.Copy.Execute(null, dataGridExperimentalData);
            }
            finally
            {
                dataGridExperimentalData.UnselectAll();
                foreach (var item in selected) { dataGridExperimentalData.SelectedItems.Add(item); }
            }
            Misc.ProcessMessage(new CopiedToClipboard());
        }

        /// <summary>
        /// Turns the legend on only for the 1000 by 650 export on white, then restores it and
        /// redraws without updating data.
        /// </summary>
        private System.Windows.Media.Imaging.BitmapSource ExportPlotWithLegend(PlotModel plot)
        {
            var isLegendVisible = plot.IsLegendVisible;
            try
            {
                plot.IsLegendVisible = true;
                return new PngExporter
                {
                    Background = OxyColors.White,
                    Width = 1000,
                    Height = 650
                }.ExportToBitmap(plot);
            }
            finally
            {
                plot.IsLegendVisible = isLegendVisible;
                plotViewExperimentalData.InvalidatePlot(false);
            }
        }
        /// <summary>
        /// Every path marks the click handled once the source has been looked up.
        /// </summary>
        private void HyperlinkSource_Click(object sender, RoutedEventArgs e)
        {
            if (e.OriginalSource is Hyperlink link)
            {
                if (IsCatalogue)
                {
                    OpenCatalogueSource(link);
                    e.Handled = true;
                    return;
                }

                var key = link.NavigateUri?.OriginalString;
                if (IsSfe)
                {
                    // Table links carry their row; legend links carry only a key, matched against
                    // the table's data sources.
                    var source = (link.DataContext as TuningData)?.SourceInfo
                        ?? Calculator.SfeDataTable.Items.FirstOrDefault(r => r.DataSource == key)
                            ?.SourceInfo;
                    if (source?.HasCitation == true)
                    {
                        new SourceCitationWindow(source) { Owner = this }.ShowDialog();
                    }
                    e.Handled = true;
                    return;
                }

                OpenHydrateSource(key);
                e.Handled = true;
            }
        }

        /// <summary>
        /// Prefers the catalogue's citation. Without one, a citation is built from the hydrate
        /// reference text, keeping the JessId of any entry found; with no reference text, nothing
        /// opens.
        /// </summary>
        private void OpenHydrateSource(string key)
        {
            var source = SourceCatalogue.Find(key);
            if (source?.HasCitation != true)
            {
                var reference = HydrateDataCatalogue.DataSourceReference(key);
                if (string.IsNullOrWhiteSpace(reference))
                {
                    return;
                }

                source = new ModelSource(key, reference, null, source?.JessId);
            }

            new SourceCitationWindow(source) { Owner = this }.ShowDialog();
        }
        private void ResultsNavigation_Click(object sender, RoutedEventArgs e)
        {
            // Switches between the overview and the last results tab.
            if (lastResultsTab != null)
            {
                SelectTab(tabOptions.IsSelected ? lastResultsTab : tabOptions);
            }
        }
        private void TuneModelParameters_Click(object sender, RoutedEventArgs e)
        {
            // Only raises the event; the owner decides what tuning means.
            TuneModelParametersRequested?.Invoke(this, EventArgs.Empty);
        }
        private void ButtonData_Click(object sender, RoutedEventArgs e) { SelectTab(tabData); }
        private void ButtonGraph_Click(object sender, RoutedEventArgs e) { if (buttonGraph.IsEnabled) { SelectTab(tabGraph); } }
        private void ButtonClose_Click(object sender, RoutedEventArgs e) { Close(); }
    }
}
