/*
 * Lets the user view and edit per-component property tables, and the ideal-gas heat capacity and
 * hydrate data, for the calculator's user mixture. The grids bind straight to the mixture's own
 * collections. The constructor wires the grids. InitializeDataGrids then builds the generated
 * columns and selects the first component on the ideal-gas and hydrate tabs; those selections
 * drive RefreshIdealCpSelection and ConfigureZhuHydrateTab. Two guard flags keep handlers from
 * treating programmatic combo box changes as user edits. A dirty flag, set by edits, pastes, model
 * changes and term resizes, decides on close whether calculator outputs are invalidated, and the
 * window refuses to close while pending grid edits or ideal-gas overrides fail to commit.
 */
using ThermoFAST.ComponentAttributes;
using ThermoFAST.Converters;
using ThermoFAST.Mixture;
using ThermoFAST.Utility;
using ThermoFAST.Message;
using ThermoFAST.Physical;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;

namespace ThermoFAST.WpfViews
{
    // Within this file, we configure how the DataGrids are displayed in ComponentPropertiesWindow
    public partial class ComponentPropertiesWindow : Window, INotifyPropertyChanged
    {
        private readonly TFCalculator calculator;
        /// <summary>
        /// Set by any cell edit, paste, model change or term resize; Window_Closed reads it to
        /// decide whether calculator outputs must be invalidated, and clearing overrides resets it
        /// to false.
        /// </summary>
        private bool hasEditedCell = false;
        /// <summary>
        /// True while RefreshIdealCpSelection reloads the selected component, so the model and
        /// term-count handlers fired by those programmatic changes neither change the model nor
        /// mark the session edited.
        /// </summary>
        private bool changingIdealCpComponent = false;
        /// <summary>
        /// True while RefreshIdealCpTermCounts repopulates the term-count combo boxes, so setting
        /// their ItemsSource and SelectedItem does not trigger a resize.
        /// </summary>
        private bool changingIdealCpTermCounts = false;
        /// <summary>
        /// Ideal-gas heat capacity entry matched to the component chosen on the ideal-gas tab; null
        /// when no entry matches, which disables the term-count boxes and empties the reference and
        /// GERG grids.
        /// </summary>
        private IdealHeatCapacityComponent selectedIdealCp;
        private bool _zhuSmallCageCanForm;
        private bool _zhuLargeSICageCanForm;
        private bool _zhuLargeSIICageCanForm;


        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Small cage can form under hydrate tab
        /// </summary>
        public bool ZhuSmallCageCanForm
        {
            // The backing field starts false, so before any component is selected no cage rows are
            // shown.
            get { return _zhuSmallCageCanForm; }
            set
            {
                // Acts only on a real change, so re-assigning the same value neither rebuilds the
                // rows nor enables the clear button.
                if (_zhuSmallCageCanForm != value)
                {
                    _zhuSmallCageCanForm = value;
                    // Raised so the two-way bound checkbox also follows values assigned from code,
                    // such as when another hydrate component is selected.
                    OnPropertyChanged(nameof(ZhuSmallCageCanForm));

                    // Rebuilds the visible hydrate rows to match the new set of checked cages.
                    SelectZhuHydrateProperties();
                    buttonClearOverrides.IsEnabled = true;

                    // Immediately apply changes to the (single) UserMixture
                    if (hydrateComponentIndex < 0) return;
                    // Writes the flag into the mixture at the selected component's position, so
                    // the change does not wait for the window to close.
                    calculator.UserMixture.ZhuSmallCageCanForm.Values[hydrateComponentIndex] = value;
                }
            }
        }

        /// <summary>
        /// Large SI cage can form under hydrate tab
        /// </summary>
        public bool ZhuLargeSICageCanForm
        {
            get { return _zhuLargeSICageCanForm; }
            set
            {
                if (_zhuLargeSICageCanForm != value)
                {
                    _zhuLargeSICageCanForm = value;
                    OnPropertyChanged(nameof(ZhuLargeSICageCanForm));

                    SelectZhuHydrateProperties();
                    buttonClearOverrides.IsEnabled = true;

                    // Immediately apply changes to the (single) UserMixture
                    if (hydrateComponentIndex < 0) return;
                    // Same write-through as the small-cage flag, using the SI large-cage values.
                    calculator.UserMixture.ZhuLargeSICageCanForm.Values[hydrateComponentIndex] = value;
                }
            }
        }

        /// <summary>
        /// Large SII cage can form under hydrate tab
        /// </summary>
        public bool ZhuLargeSIICageCanForm
        {
            get { return _zhuLargeSIICageCanForm; }
            set
            {
                if (_zhuLargeSIICageCanForm != value)
                {
                    _zhuLargeSIICageCanForm = value;
                    OnPropertyChanged(nameof(ZhuLargeSIICageCanForm));

                    SelectZhuHydrateProperties();
                    buttonClearOverrides.IsEnabled = true;

                    // Immediately apply changes to the (single) UserMixture
                    if (hydrateComponentIndex < 0) return;
                    // Same write-through as the small-cage flag, using the SII large-cage values.
                    calculator.UserMixture.ZhuLargeSIICageCanForm.Values[hydrateComponentIndex] = value;
                }
            }
        }

        /// <summary>
        /// Position of the component chosen on the hydrate tab within the mixture's per-component
        /// arrays; -1 means none is chosen, and the cage setters then skip writing to the mixture.
        /// </summary>
        private int hydrateComponentIndex = -1;

        /// <summary>
        /// Hydrate property rows shown under hydrate tab for the cage types that can form
        /// </summary>
        public ObservableCollection<ComponentPropertyRow> ZhuHydrateProperties { get; } = new ObservableCollection<ComponentPropertyRow>();


        /// <summary>
        /// Sets up the dialog for one calculator, whose user mixture supplies every table shown and
        /// receives every edit.
        /// </summary>
        public ComponentPropertiesWindow(TFCalculator calculator)
        {
            this.calculator = calculator;
            // DataContext is set before InitializeComponent so the XAML bindings to the cage flags
            // and ZhuHydrateProperties resolve against this window from the start.
            DataContext = this;
            InitializeComponent();

            // The XAML declares these grids' columns without headers; they can only be filled in
            // after InitializeComponent has created them.
            ConfigureIdealHeatCapacitySymbolHeaders();
            // The order of these names matters: index 0..2 maps to IdealHeatCapacityModel values
            // 1..3 and to the parameter tabs and image names in UpdateIdealCpModelView.
            comboBoxIdealCpModel.ItemsSource = new[]
            {
                "Temperature Polynomial",
                "Pure Reference Helmholtz",
                "GERG Hyperbolic"
            };
            // Offers polynomial term counts 0 through 7.
            comboBoxPolynomialTermCount.ItemsSource = Enumerable.Range(0, 8);
            InitializeDataGrids();

            // Confirm that A DataGridCell has been edited first
            dataGridBasicProperties.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridSolidSolidTransitions.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridPolynomialHeatCapacity.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridIdealCpLogarithmic.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridIdealCpPower.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridIdealCpPlanckEinstein.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridIdealCpReferenceConstants.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridIdealCpGerg.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridIdealCpGergConstants.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            dataGridHydrate.CellEditEnding += DataGridComponentProperties_CellEditEnding;
            // Runs last, so the button's starting state reflects only stored overrides and not the
            // cage setters that InitializeDataGrids may have fired.
            buttonClearOverrides.IsEnabled = calculator.UserMixture.ComponentOverrideCount > 0;
        }

        /// <summary>
        /// Binds every table to the mixture and rebuilds the generated columns. It also runs after
        /// overrides are cleared and after leaving the Components tab, when the mixture's tables
        /// may have been repopulated.
        /// </summary>
        private void InitializeDataGrids()
        {
            // Setup ItemsSource (list of MixtureComponent's) for the 1st tab of user's mixture components' info
            dataGridComponentInfo.ItemsSource = calculator.UserMixture.Items;

            // Setup ItemsSource (list of ComponentPropertyRow's) for the basic, classical and polynomial heat capacity tables
            dataGridBasicProperties.ItemsSource = calculator.UserMixture.BasicComponentProperties.Items;
            dataGridSolidSolidTransitions.ItemsSource = calculator.UserMixture.ClassicalSolidComponentProperties.Items;
            dataGridPolynomialHeatCapacity.ItemsSource = calculator.UserMixture.PolynomialHeatCapacityTable.Items;

            comboBoxIdealHeatCapacityComponent.ItemsSource = calculator.UserMixture.Items;
            comboBoxHydrateComponent.ItemsSource = calculator.UserMixture.Items;

            // setup columns for the 2nd and 3rd tab of basic and classical properties
            ConfigureComponentPropertyGridColumns(dataGridBasicProperties, calculator.UserMixture.BasicComponentProperties.ColumnNames);
            // In both tables the first three column names head the name, symbol and unit columns;
            // each remaining name becomes one editable value column.
            ConfigureComponentPropertyGridColumns(dataGridSolidSolidTransitions, calculator.UserMixture.ClassicalSolidComponentProperties.ColumnNames);
            // configure columns and content for the Temperature Polynomial table
            if (calculator.UserMixture.Items.Count > 0)
            {
                // Select the first component on the ideal-gas tab and hydrate tab
                comboBoxIdealHeatCapacityComponent.SelectedIndex = 0;
                // Selecting index 0 raises the combo boxes' SelectionChanged handlers only when
                // the selection actually changes. That is why the polynomial, hydrate and
                // ideal-gas setups below are also called directly, for reloads where index 0 was
                // already selected.
                comboBoxHydrateComponent.SelectedIndex = 0;
            }
            ConfigurePolynomialHeatCapacityGridColumns();

            // configure columns and content for the Zhu hydrate tab
            ConfigureZhuHydrateTab();

            // Load the selected component's ideal gas heat capacity model
            RefreshIdealCpSelection();
        }

        /// <summary>
        /// Rebuilds a property grid's columns from the header names. Names after the third map in
        /// order to Values[0], Values[1] and so on. For example, five names give read-only name,
        /// symbol and unit columns plus editable columns bound to Values[0] and Values[1]. The
        /// array must hold at least three names.
        /// </summary>
        private void ConfigureComponentPropertyGridColumns(DataGrid dataGrid, string[] columnNames)
        {
            // remove any previously configured columns
            dataGrid.Columns.Clear();

            DataGridTextColumn col = new DataGridTextColumn
            {
                Header = columnNames[0],
                Binding = new System.Windows.Data.Binding(nameof(ComponentPropertyRow.PropertyName)),
                IsReadOnly = true,
                MinWidth = 150
            };
            dataGrid.Columns.Add(col);

            // Add the symbol column
            DataGridTemplateColumn symbolCol = new DataGridTemplateColumn
            {
                Header = columnNames[1],
                IsReadOnly = true,
                MinWidth = 90
            };

            // Setup the data template to render the XAML control
            FrameworkElementFactory contentControlFactory = new FrameworkElementFactory(typeof(ContentControl));
            // A binding with no path hands the whole row to the converter, which turns it into a
            // symbol element for the cell.
            contentControlFactory.SetBinding(ContentControl.ContentProperty, new System.Windows.Data.Binding
            {
                Converter = new ComponentPropertySymbolConverter()
            });

            symbolCol.CellTemplate = new DataTemplate
            {
                VisualTree = contentControlFactory
            };

            dataGrid.Columns.Add(symbolCol);

            col = new DataGridTextColumn
            {
                Header = columnNames[2],
                Binding = new System.Windows.Data.Binding($"{nameof(ComponentPropertyRow.Unit)}") { Converter = new UnitDisplayConverter() },
                IsReadOnly = true,
                MinWidth = 75
            };
            dataGrid.Columns.Add(col);
            // Runs columnNames.Length - 3 times, so a value column exists only for each header
            // past the first three.
            for (int i = 0; i < columnNames.Length - 3; i++)
            {
                col = new DataGridTextColumn
                {
                    Header = columnNames[i + 3],
                    Binding = new System.Windows.Data.Binding($"{nameof(ComponentPropertyRow.Values)}[{i}]")
                    {
                        Converter = (IValueConverter)FindResource("DoubleDashConverter")
                    },
                    IsReadOnly = false
                };
                dataGrid.Columns.Add(col);
            }
        }

        /// <summary>
        /// Shows the polynomial terms of the component chosen on the ideal-gas tab. Each table row
        /// is one term, and the single editable column reads that component's slot in the row's
        /// Values.
        /// </summary>
        private void ConfigurePolynomialHeatCapacityGridColumns()
        {
            // remove any previously configured columns
            dataGridPolynomialHeatCapacity.Columns.Clear();

            // With no component selected, the grid is left without columns.
            if (!(comboBoxIdealHeatCapacityComponent.SelectedItem is MixtureComponent selectedComponent)) return;

            var heatCapacityTable = calculator.UserMixture.PolynomialHeatCapacityTable;
            // Only the first TermCounts[index] rows are shown. ToList takes a snapshot, so after
            // ResizeTerms this method must run again to show the new count. For example, component
            // index 2 with a count of 3 shows rows 0..2 with a column bound to Values[2].
            dataGridPolynomialHeatCapacity.ItemsSource = heatCapacityTable.Items
                .Take(heatCapacityTable.TermCounts[selectedComponent.Index]).ToList();

            // i column
            DataGridTextColumn col = new DataGridTextColumn
            {
                Header = MathText.Symbol("i"),
                Binding = new System.Windows.Data.Binding(nameof(PolynomialHeatCapacityRow.Index)),
                IsReadOnly = true
            };
            dataGridPolynomialHeatCapacity.Columns.Add(col);

            // a_i column
            col = new DataGridTextColumn
            {
                Header = MathText.SymbolIndexed("a", "i"),
                Binding = new System.Windows.Data.Binding($"{nameof(ComponentPropertyRow.Values)}[{selectedComponent.Index}]")
                {
                    Converter = (IValueConverter)FindResource("DoubleDashConverter")
                },
                IsReadOnly = false
            };
            dataGridPolynomialHeatCapacity.Columns.Add(col);
        }

        /// <summary>
        /// Loads the hydrate tab for the selected component: it records its index, copies its three
        /// cage flags into the bound properties, and builds a fixed four-column grid. The Value
        /// column reads the rows' Values at that index.
        /// </summary>
        private void ConfigureZhuHydrateTab()
        {
            if (comboBoxHydrateComponent.SelectedItem is MixtureComponent selectedComponent)
            {
                // Set before the cage properties so their setters write back to this component and
                // not the previous one.
                hydrateComponentIndex = selectedComponent.Index;
                ZhuSmallCageCanForm = calculator.UserMixture.ZhuSmallCageCanForm.Values[hydrateComponentIndex];
                ZhuLargeSICageCanForm = calculator.UserMixture.ZhuLargeSICageCanForm.Values[hydrateComponentIndex];
                ZhuLargeSIICageCanForm = calculator.UserMixture.ZhuLargeSIICageCanForm.Values[hydrateComponentIndex];
                dataGridHydrate.Columns.Clear();
                DataGridTextColumn col = new DataGridTextColumn
                {
                    Header = calculator.UserMixture.ZhuHydrateComponentProperties.ColumnNames[0],
                    Binding = new System.Windows.Data.Binding(nameof(ComponentPropertyRow.PropertyName)),
                    IsReadOnly = true,
                    MinWidth = 150
                };
                dataGridHydrate.Columns.Add(col);

                // Add the symbol column
                DataGridTemplateColumn symbolCol = new DataGridTemplateColumn
                {
                    Header = calculator.UserMixture.ZhuHydrateComponentProperties.ColumnNames[1],
                    IsReadOnly = true,
                    MinWidth = 90
                };

                // Setup the data template to render the XAML control
                FrameworkElementFactory contentControlFactory = new FrameworkElementFactory(typeof(ContentControl));
                contentControlFactory.SetBinding(ContentControl.ContentProperty, new System.Windows.Data.Binding
                {
                    Converter = new ComponentPropertySymbolConverter()
                });

                symbolCol.CellTemplate = new DataTemplate
                {
                    VisualTree = contentControlFactory,
                };

                dataGridHydrate.Columns.Add(symbolCol);

                col = new DataGridTextColumn
                {
                    Header = calculator.UserMixture.ZhuHydrateComponentProperties.ColumnNames[2],
                    Binding = new System.Windows.Data.Binding(nameof(ComponentPropertyRow.Unit)) { Converter = new UnitDisplayConverter() },
                    IsReadOnly = true,
                    MinWidth = 75
                };
                dataGridHydrate.Columns.Add(col);

                col = new DataGridTextColumn
                {
                    Header = "Value",
                    Binding = new System.Windows.Data.Binding($"{nameof(ComponentPropertyRow.Values)}[{hydrateComponentIndex}]")
                    {
                        Converter = (IValueConverter)FindResource("DoubleDashConverter")
                    },
                    IsReadOnly = false
                };
                dataGridHydrate.Columns.Add(col);
                // Called explicitly because the cage setters rebuild the rows only when a flag
                // actually changes.
                SelectZhuHydrateProperties();
            }
            else
            {
                // With no component selected, the cage setters stop writing to the mixture.
                hydrateComponentIndex = -1;
            }
        }

        /// <summary>
        /// Refills ZhuHydrateProperties, the bound ItemsSource of the hydrate grid, with the
        /// mixture's hydrate rows that apply to the checked cages. For example, with only the large
        /// SI cage checked, rows 26, 29 and 30 are kept. With no cage checked, the grid is
        /// collapsed and left empty.
        /// </summary>
        private void SelectZhuHydrateProperties()
        {
            ZhuHydrateProperties.Clear();
            if (!ZhuSmallCageCanForm && !ZhuLargeSICageCanForm && !ZhuLargeSIICageCanForm)
            {
                dataGridHydrate.Visibility = Visibility.Collapsed;
                return;
            }
            foreach (var row in calculator.UserMixture.ZhuHydrateComponentProperties.Items)
            {
                // 26 is always shown
                // 27 & 28 for the small cage; 29 & 30 for the large SI cage, 
                // 31 & 32 for the large SII cage
                switch (row.PropertyIndex)
                {
                    case 26: ZhuHydrateProperties.Add(row); break;
                    case 27:
                    case 28: if (ZhuSmallCageCanForm) ZhuHydrateProperties.Add(row); break;
                    case 29:
                    case 30: if (ZhuLargeSICageCanForm) ZhuHydrateProperties.Add(row); break;
                    case 31:
                    case 32: if (ZhuLargeSIICageCanForm) ZhuHydrateProperties.Add(row); break;
                    // Rows with any other property index are never shown on this tab.
                    default: break;
                }
            }

            // Made visible again in case an earlier call collapsed it.
            dataGridHydrate.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Shared by every editable grid. Any cell edit that ends marks the session as edited and
        /// allows clearing overrides.
        /// </summary>
        private void DataGridComponentProperties_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            hasEditedCell = true;
            buttonClearOverrides.IsEnabled = true;
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Keeps the window open if any grid edit cannot be committed or if the mixture rejects its
        /// ideal-gas overrides. The ArgumentException message is shown as a warning, so the user
        /// can correct the value and close again.
        /// </summary>
        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (!CommitIdealCpGridEdits())
            {
                e.Cancel = true;
                return;
            }
            try
            {
                calculator.UserMixture.CommitIdealHeatCapacityOverrides();
            }
            catch (ArgumentException exception)
            {
                MessageBox.Show(this, exception.Message, "Ideal gas heat capacity", MessageBoxButton.OK, MessageBoxImage.Warning);
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Syncs the parameter tab and info button to the chosen model first, even during
        /// programmatic reloads. Only a user selection with a component entry present changes the
        /// model itself.
        /// </summary>
        private void IdealCpModel_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            UpdateIdealCpModelView();
            if (changingIdealCpComponent || selectedIdealCp == null || comboBoxIdealCpModel.SelectedIndex < 0) return;
            // Combo index plus one gives the enum value. For example, "GERG Hyperbolic" at index 2
            // selects model value 3; RefreshIdealCpSelection applies the reverse mapping.
            selectedIdealCp.SelectModel((IdealHeatCapacityModel)(comboBoxIdealCpModel.SelectedIndex + 1));
            hasEditedCell = true;
            buttonClearOverrides.IsEnabled = true;
        }

        private void ConfigureIdealHeatCapacitySymbolHeaders()
        {
            // The three reference-term grids share index and coefficient headers; only the
            // Planck-Einstein grid labels its third column θ_i instead of t_i.
            foreach (var grid in new[] { dataGridIdealCpLogarithmic, dataGridIdealCpPower, dataGridIdealCpPlanckEinstein })
            {
                grid.Columns[0].Header = MathText.Symbol("i");
                grid.Columns[1].Header = MathText.SymbolIndexed("a", "i");
                grid.Columns[2].Header = MathText.SymbolIndexed(grid == dataGridIdealCpPlanckEinstein ? "θ" : "t", "i");
            }
            dataGridIdealCpGerg.Columns[0].Header = MathText.Symbol("i");
            dataGridIdealCpGerg.Columns[1].Header = MathText.SymbolIndexed("n", "i");
            dataGridIdealCpGerg.Columns[2].Header = MathText.SymbolIndexed("v", "i");
        }

        /// <summary>
        /// Pushes any cell or row still in edit mode into its bound item across all ideal-gas
        /// grids, before items are resized, replaced or committed to the mixture. It returns false
        /// at the first grid that refuses, and grids after it are not attempted.
        /// </summary>
        private bool CommitIdealCpGridEdits()
        {
            var grids = new[] { dataGridPolynomialHeatCapacity, dataGridIdealCpReferenceConstants,
                dataGridIdealCpLogarithmic, dataGridIdealCpPower, dataGridIdealCpPlanckEinstein,
                dataGridIdealCpGergConstants, dataGridIdealCpGerg };
            foreach (var grid in grids)
            {
                if (!grid.CommitEdit(DataGridEditingUnit.Cell, exitEditingMode: true) ||
                    !grid.CommitEdit(DataGridEditingUnit.Row, exitEditingMode: true)) return false;
            }
            return true;
        }

        /// <summary>
        /// Rebuilds each reference term-count box from the selected entry's limits and current
        /// counts, then selects the polynomial count stored for the selected component.
        /// </summary>
        private void RefreshIdealCpTermCounts()
        {
            changingIdealCpTermCounts = true;
            foreach (var box in new[] { comboBoxLogarithmicTermCount, comboBoxPowerTermCount, comboBoxPlanckEinsteinTermCount })
            {
                // Each box's XAML Tag ("1", "2" or "3") is parsed to the term type it controls.
                var type = (IdealReferenceTermType)int.Parse(box.Tag.ToString());
                // Offers counts from zero up to and including the maximum. For example, a maximum
                // of 4 gives 0..4, and with no entry the range is 0..15.
                box.ItemsSource = Enumerable.Range(0, (selectedIdealCp?.MaxTermCount(type) ?? 15) + 1);
                box.SelectedItem = selectedIdealCp?.GetReferenceTerms(type).Count ?? 0;
                box.IsEnabled = selectedIdealCp != null;
            }
            if (comboBoxIdealHeatCapacityComponent.SelectedItem is MixtureComponent component)
                comboBoxPolynomialTermCount.SelectedItem = calculator.UserMixture.PolynomialHeatCapacityTable.TermCounts[component.Index];
            comboBoxPolynomialTermCount.IsEnabled = selectedIdealCp != null;
            changingIdealCpTermCounts = false;
        }

        private void ReferenceTermCount_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Ignores changes made by the refresh methods themselves and changes made when no
            // entry is selected.
            if (changingIdealCpTermCounts || changingIdealCpComponent || selectedIdealCp == null) return;
            var box = (ComboBox)sender;
            if (!(box.SelectedItem is int termCount)) return;
            // If pending edits cannot be committed, the boxes are reset to the current counts and
            // nothing is resized.
            if (!CommitIdealCpGridEdits())
            {
                RefreshIdealCpTermCounts();
                return;
            }
            var type = (IdealReferenceTermType)int.Parse(box.Tag.ToString());
            selectedIdealCp.ResizeReferenceTerms(type, termCount);
            // Refreshed after resizing so the boxes show the counts that the entry actually holds
            // after ResizeReferenceTerms.
            RefreshIdealCpTermCounts();
            hasEditedCell = true;
            buttonClearOverrides.IsEnabled = true;
        }

        /// <summary>
        /// Changes the selected component's polynomial term count, after committing pending edits,
        /// then rebuilds the grid so the new number of rows is shown.
        /// </summary>
        private void PolynomialTermCount_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (changingIdealCpTermCounts || changingIdealCpComponent ||
                !(comboBoxPolynomialTermCount.SelectedItem is int termCount) ||
                !(comboBoxIdealHeatCapacityComponent.SelectedItem is MixtureComponent component)) return;
            if (!CommitIdealCpGridEdits())
            {
                RefreshIdealCpTermCounts();
                return;
            }
            calculator.UserMixture.PolynomialHeatCapacityTable.ResizeTerms(component.Index, termCount);
            ConfigurePolynomialHeatCapacityGridColumns();
            hasEditedCell = true;
            buttonClearOverrides.IsEnabled = true;
        }

        /// <summary>
        /// The model combo index selects the matching parameter tab and the info image. For
        /// example, index 1 shows the reference tab and the image whose name ends in "reference".
        /// At -1 the info button is disabled.
        /// </summary>
        private void UpdateIdealCpModelView()
        {
            var index = comboBoxIdealCpModel.SelectedIndex;
            tabIdealCpParameters.SelectedIndex = index;
            infoButtonIdealHeatCapacity.IsEnabled = index >= 0;
            if (index < 0) return;
            // Must stay in the same order as the model names given to comboBoxIdealCpModel.
            var names = new[] { "polynomial", "reference", "gerg" };
            infoButtonIdealHeatCapacity.MessageTitle = string.Format("Ideal Gas Heat Capacity: {0}", comboBoxIdealCpModel.SelectedItem);
            infoButtonIdealHeatCapacity.ImageResourcePath = "/Resources/Images/Math/desc_ideal_cp_" + names[index] + ".png";
        }

        /// <summary>
        /// Finds the ideal-gas entry whose component name matches the selected component's alias,
        /// ignoring case. It then shows that entry's model and term collections, with the guard
        /// flag raised so these programmatic changes are not taken as user edits.
        /// </summary>
        private void RefreshIdealCpSelection()
        {
            changingIdealCpComponent = true;
            selectedIdealCp = calculator.UserMixture.IdealHeatCapacityComponents.FirstOrDefault(c =>
                string.Equals(c.Component, (comboBoxIdealHeatCapacityComponent.SelectedItem as MixtureComponent)?.Alias, StringComparison.OrdinalIgnoreCase));
            comboBoxIdealCpModel.SelectedIndex = selectedIdealCp == null ? -1 : (int)selectedIdealCp.Model - 1;
            dataGridIdealCpLogarithmic.ItemsSource = selectedIdealCp?.LogarithmicTerms;
            dataGridIdealCpPower.ItemsSource = selectedIdealCp?.PowerTerms;
            dataGridIdealCpPlanckEinstein.ItemsSource = selectedIdealCp?.PlanckEinsteinTerms;
            dataGridIdealCpReferenceConstants.ItemsSource = selectedIdealCp?.ReferenceConstants;
            dataGridIdealCpGergConstants.ItemsSource = selectedIdealCp?.GergConstants;
            dataGridIdealCpGerg.ItemsSource = selectedIdealCp?.GergTerms;
            RefreshIdealCpTermCounts();
            UpdateIdealCpModelView();
            changingIdealCpComponent = false;
        }

        /// <summary>
        /// Outputs are invalidated only after something was edited, but the mixture's attribute
        /// overrides are always updated. Focus then returns to the main window if there is one.
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            if (hasEditedCell) calculator.InvalidateCalculatorOutputs();
            calculator.UserMixture.UpdateComponentAttributeOverrides();
            Application.Current.MainWindow?.Focus();
        }

        /// <summary>
        /// Puts the active table on the clipboard as text. On the ideal-gas tab, the parameter tab
        /// in view picks the table. The copied message is shown in every case.
        /// </summary>
        private void ButtonCopyData_Click(object sender, RoutedEventArgs e)
        {
            if (!tabComponentInfo.IsSelected)
            {
                if (tabBasicProperties.IsSelected) Clipboard.SetText(calculator.UserMixture.BasicComponentProperties.ToString());
                else if (tabClassicalProperties.IsSelected) Clipboard.SetText(calculator.UserMixture.ClassicalSolidComponentProperties.ToString());
                else if (tabIdealHeatCapacity.IsSelected)
                {
                    // Reference terms go out as tab-separated lines under a header, skipping terms
                    // whose type is Unused. The "R" format keeps doubles exact enough to read back
                    // to the same value.
                    if (tabIdealCpParameters.SelectedIndex == 1 && selectedIdealCp != null)
                        Clipboard.SetText("Term\tType\tCoefficient\tExponent\n" + string.Join("\n", selectedIdealCp.ReferenceTerms
                            .Where(t => t.Type != IdealReferenceTermType.Unused).Select(t => $"{t.Index}\t{t.Type}\t{t.Coefficient:R}\t{t.Exponent:R}")));
                    else if (tabIdealCpParameters.SelectedIndex == 2 && selectedIdealCp != null)
                        Clipboard.SetText("Parameter\tValue\n" + string.Join("\n", selectedIdealCp.GergParameters
                            .Select(t => $"{t.Parameter}\t{t.Value:R}")));
                    else Clipboard.SetText(calculator.UserMixture.PolynomialHeatCapacityTable.ToString());
                }
                else if (tabZhuHydrate.IsSelected) Clipboard.SetText(calculator.UserMixture.ZhuHydrateComponentProperties.ToString());
            }
            // if copying from tabComponentInfo, none of the above if/else branches are run
            Misc.ProcessMessage(new CopiedToClipboard());
        }

        /// <summary>
        /// Parses clipboard text into the table of the active tab. When parsing fails, the value
        /// returned through the out parameter is passed on to the error message. On the Components
        /// tab nothing happens.
        /// </summary>
        private void ButtonPasteData_Click(object sender, RoutedEventArgs e)
        {
            string clipboardText = Clipboard.GetText();
            if (tabBasicProperties.IsSelected)
            {
                if (calculator.UserMixture.BasicComponentProperties.TryUpdateFromString(clipboardText, out var function))
                {
                    hasEditedCell = true;
                    buttonClearOverrides.IsEnabled = true;
                }
                else Misc.ProcessMessage(new InvalidComponentPropertyClipboardData(function));
            }
            else if (tabClassicalProperties.IsSelected)
            {
                if (calculator.UserMixture.ClassicalSolidComponentProperties.TryUpdateFromString(clipboardText, out var function))
                {
                    hasEditedCell = true;
                    buttonClearOverrides.IsEnabled = true;
                }
                else Misc.ProcessMessage(new InvalidComponentPropertyClipboardData(function));
            }
            else if (tabIdealHeatCapacity.IsSelected)
            {
                // Pasting is not supported on the ideal gas heat capacity tab
                return;
            }
            else if (tabZhuHydrate.IsSelected)
            {
                if (calculator.UserMixture.ZhuHydrateComponentProperties.TryUpdateFromString(clipboardText, out var function))
                {
                    hasEditedCell = true;
                    buttonClearOverrides.IsEnabled = true;
                }
                else Misc.ProcessMessage(new InvalidComponentPropertyClipboardData(function));
            }
        }

        /// <summary>
        /// After the user confirms, drops all stored overrides and rebinds every table and
        /// selection to the mixture's reloaded values. The edited flag is reset so closing does not
        /// invalidate outputs for the cleared edits.
        /// </summary>
        private void ButtonClearOverrides_Click(object sender, RoutedEventArgs e)
        {
            if (Misc.ProcessMessage(new ClearComponentPropertyOverrides()) == MessageBoxResult.Yes)
            {
                // The UserMixture holds the overrides; clear them, then refresh grids just as in the loading phase.
                calculator.UserMixture.ClearComponentAttributeOverrides();
                InitializeDataGrids();
                RefreshIdealCpSelection();
                hasEditedCell = false;
                buttonClearOverrides.IsEnabled = false;
            }
        }

        /// <summary>
        /// Rebuilds the polynomial grid and reloads the model and reference/GERG grids for the
        /// newly chosen component.
        /// </summary>
        private void ComboBoxIdealHeatCapacityComponent_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ConfigurePolynomialHeatCapacityGridColumns();
            RefreshIdealCpSelection();
        }

        /// <summary>
        /// Leaving the Components tab commits the ideal-gas overrides, then repopulates and rebinds
        /// every component table so the other tabs reflect the mixture.
        /// </summary>
        private void TabControlComponentProperties_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Only handle selection changes coming from the tab control,
            // not internal DataGrid selection or CellEditEnding events.
            if (e.Source != tabControlComponentProperties)
            {
                return;
            }
            // Check if the leaving-tab is tabComponentInfo at present
            if (e.RemovedItems.OfType<TabItem>().Any(tab => tab == tabComponentInfo))
            {
                try
                {
                    calculator.UserMixture.CommitIdealHeatCapacityOverrides();
                }
                catch (ArgumentException exception)
                {
                    MessageBox.Show(this, exception.Message, "Ideal gas heat capacity", MessageBoxButton.OK, MessageBoxImage.Warning);
                    // The tab still changes, but the tables are not repopulated until the
                    // overrides commit.
                    return;
                }
                calculator.UserMixture.PopulateComponentTables();
                InitializeDataGrids();
            }
        }

        /// <summary>
        /// Each hydrate component change rebuilds the columns, because the Value column is bound to
        /// that component's index.
        /// </summary>
        private void ComboBoxHydrateComponent_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ConfigureZhuHydrateTab();
        }

        /// <summary>
        /// Notifies WPF bindings, such as the hydrate checkboxes, that a property of this window
        /// changed.
        /// </summary>
        protected void OnPropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        /// <summary>
        /// Custom converter to turn a ComponentPropertyRow into a MathText XAML object for DataGrid
        /// </summary>
        private sealed class ComponentPropertySymbolConverter : IValueConverter
        {
            /// <summary>
            /// Anything other than a ComponentPropertyRow gives null, which leaves the symbol cell
            /// empty.
            /// </summary>
            public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
            {
                return value is ComponentPropertyRow row
                    ? ComponentPropertySymbolFactory.Build(row)
                    : null;
            }

            /// <summary>
            /// The symbol column is read-only, so there is never a value to convert back.
            /// </summary>
            public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
                => throw new NotSupportedException();
        }
    }    
}
