/*
 * Lets the user create a custom component set or edit an existing one, then saves it. A view model
 * holds one editor per component grid row. Three value tables (basic, solid and heat-capacity
 * coefficients) each keep one value per component, matched to it by position.
 * Components_CollectionChanged keeps those positions aligned whenever a grid row is added or
 * removed, and rebuilds the value-grid columns when components are added, removed or renamed.
 * ButtonSave_Click checks the names and rebuilds the set from the editors and tables. It then
 * carries pair-interaction parameters over to the new component objects, writes the JSON file and
 * applies renames through CustomComponentSetChanges.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using ThermoFAST.Bip;
using ThermoFAST.ComponentAttributes;
using ThermoFAST.Converters;
using ThermoFAST.PureFluid;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for CustomComponentSetWindow.xaml
    /// </summary>
    public partial class CustomComponentSetWindow : Window
    {
        /// <summary>
        /// Supplies the component-set registry, the user mixture whose property tables act as row
        /// templates, and the ComponentSet that is set on save.
        /// </summary>
        private readonly TFCalculator calculator;
        /// <summary>
        /// Null when the window creates a new set. Save and the rename steps branch on this: it
        /// decides whether the set is renamed in place or added, and whether renames are applied.
        /// </summary>
        private readonly CustomComponentSet existingComponentSet;
        private readonly CustomComponentSetViewModel viewModel;

        /// <summary>
        /// Order matters here. InitializeComponentSet fills the view model, including its table
        /// properties, before DataContext is set, because those properties raise no change
        /// notification. InitializeDataGrids reads the tables, so it must follow.
        /// </summary>
        public CustomComponentSetWindow(TFCalculator calculator, CustomComponentSet componentSet = null)
        {
            this.calculator = calculator;
            this.existingComponentSet = componentSet;
            this.viewModel = new CustomComponentSetViewModel();

            InitializeComponent();
            InitializeComponentSet(componentSet);
            DataContext = viewModel;
            InitializeDataGrids();

            infoButtonPolynomialHeatCapacity.MessageTitle = "Ideal Gas Heat Capacity";
            infoButtonPolynomialHeatCapacity.ImageResourcePath = "/Resources/Images/Math/desc_cp0_series.png";

            // Subscribed only after InitializeComponentSet has added the loaded editors. The
            // handler reads the property tables, which are still null while those editors are
            // being added.
            viewModel.Components.CollectionChanged += Components_CollectionChanged;
            // Editors loaded from an existing set never passed through
            // Components_CollectionChanged, so they are hooked here for rename notifications.
            foreach (var component in viewModel.Components)
            {
                component.PropertyChanged += Component_PropertyChanged;
            }

            dataGridComponentInfo.CellEditEnding += DataGridComponentInfo_CellEditEnding;
            dataGridBasicProperties.BeginningEdit += DataGridBasicProperties_BeginningEdit;
        }

        /// <summary>
        /// Fills the view model. It sets the set name (a unique default for a new set), adds one
        /// editor per saved component in saved order, and builds the three value tables sized to
        /// that component count. Because the editors keep the saved order, column i of every table
        /// belongs to saved component i, and PopulateComponentPropertiesFromExisting relies on
        /// that.
        /// </summary>
        private void InitializeComponentSet(CustomComponentSet componentSet)
        {
            if (componentSet == null)
            {
                viewModel.ComponentSetName = calculator.ComponentSets.GetUniqueName("User Component Set");
            }
            else
            {
                viewModel.ComponentSetName = componentSet.Name;
                foreach (var component in componentSet.Items)
                {
                    viewModel.Components.Add(CustomComponentEditor.FromComponent(component));
                }
            }

            // The user mixture's tables provide the property rows (index, name, unit) used as
            // templates. They are populated on demand if still empty.
            if (calculator.UserMixture.BasicComponentProperties.Items.Count == 0)
            {
                calculator.UserMixture.PopulateComponentTables();
            }

            viewModel.BasicComponentProperties = CustomComponentPropertyTable.FromComponentProperties(calculator.UserMixture.BasicComponentProperties.Items, viewModel.Components);
            viewModel.ClassicalSolidComponentProperties = CustomComponentPropertyTable.FromComponentProperties(calculator.UserMixture.ClassicalSolidComponentProperties.Items, viewModel.Components);
            // Passing null for a new set leaves every coefficient at its row default.
            viewModel.PolynomialHeatCapacityTable = CustomPolynomialHeatCapacityTable.FromComponents(viewModel.Components, componentSet?.Items);
            PopulateComponentPropertiesFromExisting(componentSet?.Items);

            // The row with PropertyIndex 5 is the editable source. Any insert, remove or cell
            // write on its Values triggers a copy into row 6.
            var relativeMolarMassRow = viewModel.BasicComponentProperties.Items.First(row => row.PropertyIndex == 5); // M

            relativeMolarMassRow.Values.CollectionChanged += (sender, e) =>
            {
                UpdateRelativeMolarMass();
            };

            UpdateRelativeMolarMass();
        }

        /// <summary>
        /// Mirrors every value of the PropertyIndex 5 row into the PropertyIndex 6 row by position.
        /// Row 6 is made read-only in DataGridBasicProperties_BeginningEdit, so it only ever shows
        /// the copied values.
        /// </summary>
        private void UpdateRelativeMolarMass()
        {
            var relativeMolarMassRow = viewModel.BasicComponentProperties.Items.First(row => row.PropertyIndex == 5); // M
            var absoluteMolarMassRow = viewModel.BasicComponentProperties.Items.First(row => row.PropertyIndex == 6); // Mw.

            // During an add or remove the rows are resized one after another. For example, adding
            // a third component grows one row to 3 values while the other still has 2. The call
            // raised in between returns here, and the explicit call at the end of
            // Components_CollectionChanged copies all 3.
            if (relativeMolarMassRow.Values.Count != absoluteMolarMassRow.Values.Count)
            {
                // Only copy when both rows hold the same number of components.
                return;
            }

            for (int i = 0; i < relativeMolarMassRow.Values.Count; i++)
            {
                absoluteMolarMassRow.Values[i] = relativeMolarMassRow.Values[i];
            }
        }

        /// <summary>
        /// Cancels any edit of the PropertyIndex 6 row, whose values come only from
        /// UpdateRelativeMolarMass.
        /// </summary>
        private void DataGridBasicProperties_BeginningEdit(object sender, DataGridBeginningEditEventArgs e)
        {
            if (e.Row.Item is CustomComponentPropertyRow row && row.PropertyIndex == 6)
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// Builds the value-grid columns from the current tables. It binds the heat-capacity combo
        /// box to the same Components collection, so new rows appear there as well. The first
        /// component is selected so the coefficient grid starts with a column.
        /// </summary>
        private void InitializeDataGrids()
        {
            ConfigureComponentPropertyGridColumns(dataGridBasicProperties, viewModel.BasicComponentProperties.ColumnNames);
            ConfigureComponentPropertyGridColumns(dataGridSolidSolidTransitions, viewModel.ClassicalSolidComponentProperties.ColumnNames);

            comboBoxPolynomialHeatCapacityComponent.ItemsSource = viewModel.Components;
            comboBoxPolynomialHeatCapacityComponent.DisplayMemberPath = nameof(CustomComponentEditor.Name);
            if (viewModel.Components.Count > 0)
            {
                comboBoxPolynomialHeatCapacityComponent.SelectedIndex = 0;
            }

            ConfigurePolynomialHeatCapacityGridColumns();
        }

        private static bool IsClassicalSolidProperty(int propertyIndex)
        {
            return propertyIndex == 12 || // Δh_fus
                   propertyIndex == 13 || // Δcp_fus
                   propertyIndex == 14 || // Δv_fus
                   propertyIndex == 18 || // T_ss1
                   propertyIndex == 19 || // Δh_ss1
                   propertyIndex == 20 || // T_ss2
                   propertyIndex == 21 || // Δh_ss2
                   propertyIndex == 22 || // T_ss3
                   propertyIndex == 23 || // Δh_ss3
                   propertyIndex == 24 || // T_ss4
                   propertyIndex == 25;  // Δh_ss4
        }

        /// <summary>
        /// Rebuilds all columns of a property grid. The first two are read-only property name and
        /// unit; each further header gets a column bound by path to Values[i]. For example, with 3
        /// components the names array has 5 entries and the value columns bind Values[0], Values[1]
        /// and Values[2]. The columns are cleared first so repeated calls never stack duplicates.
        /// </summary>
        private void ConfigureComponentPropertyGridColumns(DataGrid dataGrid, string[] columnNames)
        {
            dataGrid.Columns.Clear();

            var propertyNameColumn = new DataGridTextColumn
            {
                Header = columnNames[0],
                Binding = new System.Windows.Data.Binding(nameof(CustomComponentPropertyRow.PropertyName)),
                IsReadOnly = true,
                MinWidth = 150,
            };
            dataGrid.Columns.Add(propertyNameColumn);

            var unitNameColumn = new DataGridTextColumn
            {
                Header = columnNames[1],
                Binding = new System.Windows.Data.Binding(nameof(CustomComponentPropertyRow.UnitShortName))
                {
                    Converter = new UnitDisplayConverter()
                },
                IsReadOnly = true,
                MinWidth = 75,
            };
            dataGrid.Columns.Add(unitNameColumn);

            for (var i = 0; i < columnNames.Length - 2; i++)
            {
                var valueColumn = new DataGridTextColumn
                {
                    Header = columnNames[i + 2],
                    Binding = new System.Windows.Data.Binding($"{nameof(CustomComponentPropertyRow.Values)}[{i}]")
                    {
                        Converter = (System.Windows.Data.IValueConverter)FindResource("DoubleDashConverter")
                    },
                    IsReadOnly = false,
                };
                dataGrid.Columns.Add(valueColumn);
            }
        }

        /// <summary>
        /// The coefficient grid shows one component at a time: a read-only series-term column (1 to
        /// 7) and one value column bound to the selected component's position in Components. With
        /// no selection the grid is left with no columns.
        /// </summary>
        private void ConfigurePolynomialHeatCapacityGridColumns()
        {
            dataGridPolynomialHeatCapacity.Columns.Clear();

            var selectedComponent = comboBoxPolynomialHeatCapacityComponent.SelectedItem as CustomComponentEditor;
            if (selectedComponent == null)
            {
                return;
            }

            var seriesColumn = new DataGridTextColumn
            {
                Header = "Series Term",
                Binding = new System.Windows.Data.Binding(nameof(CustomPolynomialHeatCapacityRow.Index)),
                IsReadOnly = true,
            };
            dataGridPolynomialHeatCapacity.Columns.Add(seriesColumn);

            // The position is looked up on every call, so the binding index follows the component
            // after earlier rows are added or removed.
            var componentIndex = viewModel.Components.IndexOf(selectedComponent);
            if (componentIndex >= 0)
            {
                var valueColumn = new DataGridTextColumn
                {
                    Header = "Coefficient Value",
                    Binding = new System.Windows.Data.Binding($"{nameof(CustomPolynomialHeatCapacityRow.Values)}[{componentIndex}]")
                    {
                        Converter = (System.Windows.Data.IValueConverter)FindResource("DoubleDashConverter")
                    },
                    IsReadOnly = false,
                };
                dataGridPolynomialHeatCapacity.Columns.Add(valueColumn);
            }
        }

        /// <summary>
        /// Keeps every value row aligned with Components. An add inserts placeholders at the same
        /// index, a remove deletes at the same index, and a reset resizes to the new count.
        /// Property rows use NaN as the placeholder and coefficient rows use their per-term
        /// default. Other actions change no values. The columns are always rebuilt afterwards,
        /// because their number and headers depend on the component list.
        /// </summary>
        private void Components_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Update tabular data

            var rows = viewModel.BasicComponentProperties.Items.Concat(viewModel.ClassicalSolidComponentProperties.Items);

            if (e.Action == NotifyCollectionChangedAction.Add && e.NewItems != null)
            {
                foreach (CustomComponentEditor component in e.NewItems)
                {
                    // New editors are hooked so that a later rename refreshes the column headers.
                    component.PropertyChanged += Component_PropertyChanged;
                }

                // Example: appending one row to 2 components gives NewStartingIndex 2 and a count
                // of 1, so each row gets one placeholder at index 2.
                var newStartingIndex = e.NewStartingIndex;

                foreach (CustomComponentPropertyRow row in rows)
                {
                    row.InsertValues(newStartingIndex, e.NewItems.Count);
                }

                foreach (var seriesRow in viewModel.PolynomialHeatCapacityTable.Items)
                {
                    seriesRow.InsertValues(newStartingIndex, e.NewItems.Count);
                }
            }
            else if (e.Action == NotifyCollectionChangedAction.Remove && e.OldItems != null)
            {
                foreach (CustomComponentEditor component in e.OldItems)
                {
                    // Unhooked so that removed editors no longer trigger header rebuilds.
                    component.PropertyChanged -= Component_PropertyChanged;
                }

                var oldStartingIndex = e.OldStartingIndex;

                foreach (CustomComponentPropertyRow row in rows)
                {
                    row.RemoveValues(oldStartingIndex, e.OldItems.Count);
                }

                foreach (var seriesRow in viewModel.PolynomialHeatCapacityTable.Items)
                {
                    seriesRow.RemoveValues(oldStartingIndex, e.OldItems.Count);
                }
            }
            else if (e.Action == NotifyCollectionChangedAction.Reset)
            {
                foreach (CustomComponentPropertyRow row in rows)
                {
                    row.ResetValues(viewModel.Components.Count);
                }

                foreach (var seriesRow in viewModel.PolynomialHeatCapacityTable.Items)
                {
                    seriesRow.ResetValues(viewModel.Components.Count);
                }
            }

            ConfigureComponentPropertyGridColumns(dataGridBasicProperties, viewModel.BasicComponentProperties.ColumnNames);
            ConfigureComponentPropertyGridColumns(dataGridSolidSolidTransitions, viewModel.ClassicalSolidComponentProperties.ColumnNames);

            // Copies again once every row has reached its new length, since the calls raised
            // during the resize returned early.
            UpdateRelativeMolarMass();

            // Update PolynomialHeatCapacityTable
            if (comboBoxPolynomialHeatCapacityComponent.SelectedIndex < 0 &&
                viewModel.Components.Count > 0)
            {
                comboBoxPolynomialHeatCapacityComponent.SelectedIndex = 0;
            }

            ConfigurePolynomialHeatCapacityGridColumns();
        }

        /// <summary>
        /// A component name is the header of its value columns, so a rename rebuilds all column
        /// sets. Other editor properties appear in no header and are ignored.
        /// </summary>
        private void Component_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(CustomComponentEditor.Name))
            {
                ConfigureComponentPropertyGridColumns(dataGridBasicProperties, viewModel.BasicComponentProperties.ColumnNames);
                ConfigureComponentPropertyGridColumns(dataGridSolidSolidTransitions, viewModel.ClassicalSolidComponentProperties.ColumnNames);
                ConfigurePolynomialHeatCapacityGridColumns();
            }
        }

        /// <summary>
        /// Also rebuilds the headers when an edit in the name column ends. The match is on the
        /// header text, which must stay equal to the "Component" header in the XAML.
        /// </summary>
        private void DataGridComponentInfo_CellEditEnding(object sender, DataGridCellEditEndingEventArgs e)
        {
            if (e.Column is DataGridTextColumn textColumn)
            {
                if (textColumn.Header?.ToString() == "Component")
                {
                    ConfigureComponentPropertyGridColumns(dataGridBasicProperties, viewModel.BasicComponentProperties.ColumnNames);
                    ConfigureComponentPropertyGridColumns(dataGridSolidSolidTransitions, viewModel.ClassicalSolidComponentProperties.ColumnNames);
                    ConfigurePolynomialHeatCapacityGridColumns();
                }
            }
        }

        private void ComboBoxPolynomialHeatCapacityComponent_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            ConfigurePolynomialHeatCapacityGridColumns();
        }

        /// <summary>
        /// Validates, then rebuilds the set. It checks the set name, requires at least one named
        /// component, blocks data on unnamed rows and rejects duplicate names. It then recreates
        /// each component from its editor and table columns, restores pair parameters, writes the
        /// file, applies renames and makes the set current. Any failed check shows a warning and
        /// returns before anything is changed.
        /// </summary>
        private void ButtonSave_Click(object sender, RoutedEventArgs e)
        {
            var componentSetName = viewModel.ComponentSetName?.Trim();
            if (string.IsNullOrWhiteSpace(componentSetName))
            {
                MessageBox.Show("Enter a component set name before saving.", "Name Required", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Ordinal comparison, so a change of letter case alone counts as a rename.
            var nameChanged = existingComponentSet != null && !string.Equals(existingComponentSet.Name, componentSetName, StringComparison.Ordinal);
            var componentSetWithSameName = calculator.ComponentSets.FromName(componentSetName);
            // A name held by another set is taken; finding the set being edited under its own name
            // is not.
            var nameTaken = componentSetWithSameName != null && !ReferenceEquals(componentSetWithSameName, existingComponentSet);
            // Both a rename and a clash go through GetUniqueName. An unchanged name of an existing
            // set, or a free name for a new set, is used as typed after trimming.
            var savedComponentSetName = (nameChanged || nameTaken) ? calculator.ComponentSets.GetUniqueName(componentSetName) : componentSetName;
            if (string.IsNullOrWhiteSpace(savedComponentSetName))
            {
                MessageBox.Show("Enter a valid component set name before saving.", "Name Required", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // The name becomes the file name, so it may hold no character a file name cannot.
            if (savedComponentSetName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                MessageBox.Show("The component set name cannot contain characters that are invalid in a file name.", "Invalid Name", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Rows with a blank name are left out, such as the empty row the grid keeps for
            // adding.
            var componentsToSave = viewModel.Components.Where(c => !string.IsNullOrWhiteSpace(c.Name)).ToList();
            if (componentsToSave.Count == 0)
            {
                MessageBox.Show("Enter at least one component with a name before saving.", "Component Required", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            if (HasUnnamedComponentData())
            {
                MessageBox.Show("Components with data require names. Please name or remove incomplete rows.", "Component Name Required", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Names are compared trimmed and case-insensitively, so "Water" and " water " count as
            // duplicates.
            var duplicateComponentNames = componentsToSave
                .GroupBy(c => c.Name.Trim(), StringComparer.OrdinalIgnoreCase)
                .Where(g => g.Count() > 1)
                .Select(g => g.Key)
                .ToList();
            if (duplicateComponentNames.Count > 0)
            {
                MessageBox.Show("Component names must be unique. Please rename duplicates before saving.", "Duplicate Component Names", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // When editing, the same set object is reused and rebuilt in place. A new set gets the
            // chosen name from its constructor.
            var componentSet = existingComponentSet ?? new CustomComponentSet(calculator, savedComponentSetName);
            var originalComponentSetName = existingComponentSet?.Name;
            // Pair parameters are copied into new BipCoefficients keyed by the old component
            // pairs, before the set is cleared and rebuilt. They are re-added further down under
            // the matching new components.
            var existingBinaryInteractions = new[] { componentSet.CubicBipVle, componentSet.CubicBipSfe }
                .ToDictionary(
                    table => table,
                    table => table.Items.ToDictionary(pair => pair.Key, pair => new BipCoefficients(pair.Value)));

            var existingComponents = componentSet.Items.ToArray();
            // Every old component starts out mapped to null. Only old components whose editor is
            // saved get a new target, so deleted or blanked ones stay null.
            var componentMap = existingComponents.ToDictionary(component => (Component)component, component => (Component)null);

            CustomComponentSetChanges changes = null;
            if (existingComponentSet != null)
            {
                // Each old component maps to its trimmed new name, or to null if its editor was
                // removed or its name blanked.
                var existingNames = existingComponents.ToDictionary(component => (Component)component, component => (string)null);

                foreach (var editor in viewModel.Components)
                {
                    if (editor.OriginalComponent != null && !string.IsNullOrWhiteSpace(editor.Name))
                    {
                        existingNames[editor.OriginalComponent] = editor.Name.Trim();
                    }
                }

                // Built from the set and the name mapping before the set is renamed and cleared.
                changes = new CustomComponentSetChanges(componentSet, savedComponentSetName, existingNames);
            }

            if (existingComponentSet != null)
            {
                calculator.ComponentSets.Rename(componentSet, savedComponentSetName);
            }

            // From here on the set holds only the components rebuilt below.
            componentSet.Clear();

            foreach (var editor in componentsToSave)
            {
                // The index into the full Components list, not into componentsToSave, because the
                // table columns follow the full list. For example, with rows [A, blank, B], B
                // reads column 2.
                var componentIndex = viewModel.Components.IndexOf(editor);
                // Index 5 supplies the molar mass; row 6 only mirrors it and is never read here.
                var molarMass = GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, 5);
                var criticalTemperature = GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, 1);
                var criticalPressure = GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, 2);
                var acentricFactor = GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, 4);
                var triplePointTemperature = GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, 7);
                var triplePointPressure = GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, 8);
                var enthalpyOfFusion = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 12);
                var deltaCpOfFusion = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 13);
                var deltaVOfFusion = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 14);
                var temperatureSS1 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 18);
                var enthalpySS1 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 19);
                var temperatureSS2 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 20);
                var enthalpySS2 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 21);
                var temperatureSS3 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 22);
                var enthalpySS3 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 23);
                var temperatureSS4 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 24);
                var enthalpySS4 = GetPropertyValue(viewModel.ClassicalSolidComponentProperties, componentIndex, 25);
                var polynomialHeatCapacityCoefficients = GetPolynomialHeatCapacityCoefficients(componentIndex);

                var component = new CustomComponent(
                    componentSet,
                    editor.Name.Trim(),
                    molarMass,
                    criticalTemperature,
                    criticalPressure,
                    acentricFactor,
                    triplePointTemperature,
                    triplePointPressure,
                    enthalpyOfFusion,
                    deltaCpOfFusion,
                    deltaVOfFusion,
                    temperatureSS1,
                    enthalpySS1,
                    temperatureSS2,
                    enthalpySS2,
                    temperatureSS3,
                    enthalpySS3,
                    temperatureSS4,
                    enthalpySS4,
                    polynomialHeatCapacityCoefficients);
                // Optional properties are read from the basic table by their own indices. Missing
                // rows give NaN.
                foreach (var optionalPropertyIndex in CustomComponent.OptionalPropertyIndices)
                {
                    component.SetOptionalProperty(
                        optionalPropertyIndex,
                        GetPropertyValue(viewModel.BasicComponentProperties, componentIndex, optionalPropertyIndex));
                }
                // Null metadata is stored as an empty string.
                component.IupacName = editor.DisplayName ?? string.Empty;
                component.CasRegistryNumber = editor.CasRegistryNumber ?? string.Empty;
                component.ChemicalFormula = editor.ChemicalFormula ?? string.Empty;
                component.CarbonNumber = editor.CarbonNumber ?? string.Empty;
                component.HydrogenNumber = editor.HydrogenNumber ?? string.Empty;
                
                componentSet.Add(component);

                // Rows added in this window have no original, so they take no part in the
                // pair-parameter or rename mapping.
                if (editor.OriginalComponent != null)
                {
                    componentMap[editor.OriginalComponent] = component;
                }
            }

            // A stored pair is restored only when both of its old components map to saved new
            // components. Pairs involving a removed component, or a component missing from the
            // map, are dropped.
            foreach (var table in existingBinaryInteractions)
            {
                foreach (var pair in table.Value)
                {
                    if (componentMap.TryGetValue(pair.Key.Item1, out var firstComponent) &&
                        componentMap.TryGetValue(pair.Key.Item2, out var secondComponent) &&
                        firstComponent != null && secondComponent != null)
                    {
                        table.Key.Add(firstComponent, secondComponent, pair.Value);
                    }
                }
            }

            // A new set enters the registry only after it has been fully built.
            if (existingComponentSet == null)
            {
                calculator.ComponentSets.Add(componentSet);
            }

            // The file name is the final set name plus ".json" in the custom sets directory.
            var filePath = Path.Combine(TFCalculator.CustomComponentSetsDirectory, $"{componentSet.Name}.json");
            componentSet.Save(filePath);
            // After a rename the file under the old name is handled. If the names differ only in
            // letter case the Move branch runs; for any other rename the old file is deleted.
            if (!string.IsNullOrWhiteSpace(originalComponentSetName) && !string.Equals(originalComponentSetName, componentSet.Name, StringComparison.Ordinal))
            {
                var oldFilePath = Path.Combine(TFCalculator.CustomComponentSetsDirectory, $"{originalComponentSetName}.json");
                if (File.Exists(oldFilePath))
                {
                    if (string.Equals(originalComponentSetName, componentSet.Name, StringComparison.OrdinalIgnoreCase))
                    {
                        File.Move(oldFilePath, filePath);
                    }
                    else
                    {
                        File.Delete(oldFilePath);
                    }
                }
            }

            // Runs only when an existing set was edited. It receives the old-to-new component map,
            // with null for components that were removed.
            changes?.Apply(calculator, componentMap);

            calculator.ComponentSet = componentSet;
            Application.Current.MainWindow?.Focus();
            Close();
        }

        /// <summary>
        /// Copies saved property values into the freshly built tables by position, matching
        /// component i to column i. Null components and columns beyond a row's length are skipped,
        /// so those cells keep NaN.
        /// </summary>
        private void PopulateComponentPropertiesFromExisting(IReadOnlyList<CustomComponent> components)
        {
            if (components == null)
            {
                return;
            }

            var rows = viewModel.BasicComponentProperties.Items.Concat(viewModel.ClassicalSolidComponentProperties.Items);

            for (var componentIndex = 0; componentIndex < components.Count; componentIndex++)
            {
                var component = components[componentIndex];
                if (component == null)
                {
                    continue;
                }

                foreach (var row in rows)
                {
                    if (componentIndex >= row.Values.Count)
                    {
                        continue;
                    }

                    row.Values[componentIndex] = GetComponentPropertyValue(component, row.PropertyIndex);
                }
            }
        }

        /// <summary>
        /// Optional indices are checked first, so they take precedence over the switch. Index 6
        /// returns MolarMass, the same value as index 5. Any other unlisted index gives NaN, the
        /// same placeholder the tables use for an empty cell.
        /// </summary>
        private static double GetComponentPropertyValue(CustomComponent component, int propertyIndex)
        {
            if (CustomComponent.OptionalPropertyIndices.Contains(propertyIndex))
            {
                return component.GetOptionalProperty(propertyIndex);
            }

            return propertyIndex switch
            {
                5 => component.MolarMass,                // M
                6 => component.MolarMass,                // Mw (absolute molar mass, same as M for custom components)
                1 => component.CriticalTemperature,         // Tc
                2 => component.CriticalPressure,         // Pc
                4 => component.AcentricFactor,         // ω
                7 => component.TriplePointTemperature,      // T_tp
                8 => component.TriplePointPressure,         // p_tp
                12 => component.EnthalpyOfFusion,   // Δh_fus
                13 => component.DeltaCpOfFusion,    // Δcp_fus
                14 => component.DeltaVOfFusion,     // Δv_fus
                18 => component.TemperatureSS1,     // T_ss1
                19 => component.EnthalpySS1,        // Δh_ss1
                20 => component.TemperatureSS2,     // T_ss2
                21 => component.EnthalpySS2,        // Δh_ss2
                22 => component.TemperatureSS3,     // T_ss3
                23 => component.EnthalpySS3,        // Δh_ss3
                24 => component.TemperatureSS4,     // T_ss4
                25 => component.EnthalpySS4,        // Δh_ss4
                _ => double.NaN,
            };
        }

        /// <summary>
        /// Returns NaN when the table has no row for the property or the index is out of range. An
        /// index of -1 from IndexOf is also caught here.
        /// </summary>
        private double GetPropertyValue(CustomComponentPropertyTable componentProperties, int componentIndex, int propertyIndex)
        {
            var row = componentProperties.Items.FirstOrDefault(item => item.PropertyIndex == propertyIndex);
            if (row == null || componentIndex < 0 || componentIndex >= row.Values.Count)
            {
                return double.NaN;
            }

            return row.Values[componentIndex];
        }

        /// <summary>
        /// Always returns 7 coefficients. Entry i comes from coefficient row i (series term i + 1),
        /// and a missing row or column gives NaN.
        /// </summary>
        private double[] GetPolynomialHeatCapacityCoefficients(int componentIndex)
        {
            var coefficients = new double[7];
            for (var i = 0; i < coefficients.Length; i++)
            {
                if (i >= viewModel.PolynomialHeatCapacityTable.Items.Count)
                {
                    coefficients[i] = double.NaN;
                    continue;
                }

                var row = viewModel.PolynomialHeatCapacityTable.Items[i];
                coefficients[i] = componentIndex >= 0 && componentIndex < row.Values.Count
                    ? row.Values[componentIndex]
                    : double.NaN;
            }
            return coefficients;
        }

        /// <summary>
        /// Returns true if any row with a blank name holds something to lose. That is metadata, a
        /// non-NaN value in the basic or solid tables, or a coefficient other than its default.
        /// Named rows are skipped, and an empty list returns false.
        /// </summary>
        private bool HasUnnamedComponentData()
        {
            var rows = viewModel.BasicComponentProperties.Items.Concat(viewModel.ClassicalSolidComponentProperties.Items);
            for (var componentIndex = 0; componentIndex < viewModel.Components.Count; componentIndex++)
            {
                var editor = viewModel.Components[componentIndex];
                if (!string.IsNullOrWhiteSpace(editor.Name))
                {
                    continue;
                }

                if (editor.HasMetadata)
                {
                    return true;
                }

                foreach (var row in rows)
                {
                    if (componentIndex < row.Values.Count && !double.IsNaN(row.Values[componentIndex]))
                    {
                        return true;
                    }
                }

                foreach (var seriesRow in viewModel.PolynomialHeatCapacityTable.Items)
                {
                    if (componentIndex < seriesRow.Values.Count && seriesRow.Values[componentIndex] != CustomPolynomialHeatCapacityRow.DefaultPolynomialHeatCapacityValue(seriesRow.Index))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        private void ButtonCancel_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// The window's DataContext. Components is get-only, so the collection subscribed in the
        /// constructor is the one that persists. The three table properties raise no change
        /// notification and are set before DataContext is assigned.
        /// </summary>
        private class CustomComponentSetViewModel : System.ComponentModel.INotifyPropertyChanged
        {
            private string componentSetName;

            public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

            public string ComponentSetName
            {
                get => componentSetName;
                // Notifies only on a real change, so the text box binding does not update in a
                // loop.
                set
                {
                    if (componentSetName != value)
                    {
                        componentSetName = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(ComponentSetName)));
                    }
                }
            }

            public ObservableCollection<CustomComponentEditor> Components { get; } = new ObservableCollection<CustomComponentEditor>();
            public CustomComponentPropertyTable BasicComponentProperties { get; set; }
            public CustomComponentPropertyTable ClassicalSolidComponentProperties { get; set; }
            public CustomPolynomialHeatCapacityTable PolynomialHeatCapacityTable { get; set; }
        }

        /// <summary>
        /// One editable grid row. Besides the text fields bound to the info grid it links back to
        /// the saved component it was loaded from. Save uses that link for renames and
        /// pair-parameter mapping.
        /// </summary>
        private class CustomComponentEditor : System.ComponentModel.INotifyPropertyChanged
        {
            private string name;
            private string displayName;
            private string casRegistryNumber;
            private string chemicalFormula;
            private string carbonNumber;
            private string hydrogenNumber;

            public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Set only by FromComponent. Rows the user adds in the grid keep null.
            /// </summary>
            public CustomComponent OriginalComponent { get; private set; }

            public string Name
            {
                get => name;
                set
                {
                    if (name != value)
                    {
                        name = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(Name)));
                    }
                }
            }

            public string DisplayName
            {
                get => displayName;
                set
                {
                    if (displayName != value)
                    {
                        displayName = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(DisplayName)));
                    }
                }
            }

            public string CasRegistryNumber
            {
                get => casRegistryNumber;
                set
                {
                    if (casRegistryNumber != value)
                    {
                        casRegistryNumber = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(CasRegistryNumber)));
                    }
                }
            }

            public string ChemicalFormula
            {
                get => chemicalFormula;
                set
                {
                    if (chemicalFormula != value)
                    {
                        chemicalFormula = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(ChemicalFormula)));
                    }
                }
            }

            public string CarbonNumber
            {
                get => carbonNumber;
                set
                {
                    if (carbonNumber != value)
                    {
                        carbonNumber = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(CarbonNumber)));
                    }
                }
            }

            public string HydrogenNumber
            {
                get => hydrogenNumber;
                set
                {
                    if (hydrogenNumber != value)
                    {
                        hydrogenNumber = value;
                        PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(nameof(HydrogenNumber)));
                    }
                }
            }

            /// <summary>
            /// True if any text field other than Name is filled. HasUnnamedComponentData uses it to
            /// detect unnamed rows that hold data.
            /// </summary>
            public bool HasMetadata => !string.IsNullOrWhiteSpace(DisplayName) ||
                                        !string.IsNullOrWhiteSpace(CasRegistryNumber) ||
                                        !string.IsNullOrWhiteSpace(ChemicalFormula) ||
                                        !string.IsNullOrWhiteSpace(CarbonNumber) ||
                                        !string.IsNullOrWhiteSpace(HydrogenNumber);

            public static CustomComponentEditor FromComponent(CustomComponent component)
            {
                return new CustomComponentEditor
                {
                    OriginalComponent = component,
                    Name = component.Name,
                    DisplayName = component.IupacName,
                    CasRegistryNumber = component.CasRegistryNumber,
                    ChemicalFormula = component.ChemicalFormula,
                    CarbonNumber = component.CarbonNumber,
                    HydrogenNumber = component.HydrogenNumber,
                };
            }
        }

        /// <summary>
        /// One property across all components. Values holds one entry per component in Components
        /// order, and NaN marks an empty value.
        /// </summary>
        private class CustomComponentPropertyRow
        {
            public CustomComponentPropertyRow(int propertyIndex, string propertyName, string unitShortName, int componentCount)
            {
                PropertyIndex = propertyIndex;
                PropertyName = propertyName;
                UnitShortName = unitShortName;
                Values = new ObservableCollection<double>(Enumerable.Repeat(double.NaN, componentCount));
            }

            public int PropertyIndex { get; }

            public string PropertyName { get; }

            public string UnitShortName { get; }

            public ObservableCollection<double> Values { get; }

            /// <summary>
            /// Inserts count NaN values at consecutive positions starting at startIndex, so the new
            /// entries keep the order of the new components.
            /// </summary>
            public void InsertValues(int startIndex, int count)
            {
                for (var i = 0; i < count; i++)
                {
                    Values.Insert(startIndex + i, double.NaN);
                }
            }

            /// <summary>
            /// Removes count values at the same index, because each removal shifts the later values
            /// down. For example, removing 2 at index 1 from [a, b, c, d] leaves [a, d]. The guard
            /// stops once the index is past the end.
            /// </summary>
            public void RemoveValues(int startIndex, int count)
            {
                for (var i = 0; i < count; i++)
                {
                    if (startIndex < Values.Count)
                    {
                        Values.RemoveAt(startIndex);
                    }
                }
            }

            /// <summary>
            /// Discards all values and refills componentCount NaN entries.
            /// </summary>
            public void ResetValues(int componentCount)
            {
                Values.Clear();
                for (var i = 0; i < componentCount; i++)
                {
                    Values.Add(double.NaN);
                }
            }
        }

        /// <summary>
        /// Holds a reference to the shared Components collection, so ColumnCount and ColumnNames
        /// always follow the current list without being rebuilt.
        /// </summary>
        private class CustomComponentPropertyTable
        {
            private readonly ObservableCollection<CustomComponentEditor> components;

            private CustomComponentPropertyTable(ObservableCollection<CustomComponentEditor> components)
            {
                this.components = components;
            }

            public ObservableCollection<CustomComponentPropertyRow> Items { get; } = new ObservableCollection<CustomComponentPropertyRow>();

            public int ColumnCount => 2 + components.Count;

            /// <summary>
            /// Produces the grid headers: "Property", "Unit", then one name per component. A blank
            /// name falls back to a 1-based label. For example, components ["", "CO2"] give
            /// Property, Unit, Component 1, CO2.
            /// </summary>
            public string[] ColumnNames
            {
                get
                {
                    var names = new string[ColumnCount];
                    names[0] = "Property";
                    names[1] = "Unit";
                    for (var i = 0; i < components.Count; i++)
                    {
                        var name = components[i]?.Name;
                        names[i + 2] = string.IsNullOrWhiteSpace(name) ? $"Component {i + 1}" : name;
                    }

                    return names;
                }
            }

            /// <summary>
            /// Copies only the index, name and unit of each template row. Values start as NaN, one
            /// per current component.
            /// </summary>
            public static CustomComponentPropertyTable FromComponentProperties(IEnumerable<ComponentPropertyRow> componentProperties, ObservableCollection<CustomComponentEditor> components)
            {
                var result = new CustomComponentPropertyTable(components);

                foreach (var row in componentProperties)
                {
                    result.Items.Add(new CustomComponentPropertyRow(
                        row.PropertyIndex,
                        row.PropertyName,
                        row.UnitShortName,
                        components.Count));
                }

                return result;
            }
        }

        /// <summary>
        /// One heat-capacity series term across all components. Index is the 1-based term number
        /// shown in the grid.
        /// </summary>
        private class CustomPolynomialHeatCapacityRow
        {
            public CustomPolynomialHeatCapacityRow(int index, int componentCount)
            {
                Index = index;
                Values = new ObservableCollection<double>(Enumerable.Repeat(DefaultPolynomialHeatCapacityValue(index), componentCount));
            }

            public int Index { get; }
            
            public ObservableCollection<double> Values { get; }

            /// <summary>
            /// Term 1 defaults to 2.5 and every other term to 0.0. New and reset entries use these
            /// values instead of NaN.
            /// </summary>
            public static double DefaultPolynomialHeatCapacityValue(int seriesIndex)
            {
                return seriesIndex switch
                {
                    1 => 2.5,
                    _ => 0.0,
                };
            }

            /// <summary>
            /// Like the property row, but it inserts this term's default value.
            /// </summary>
            public void InsertValues(int startIndex, int count)
            {
                for (var i = 0; i < count; i++)
                {
                    Values.Insert(startIndex + i, DefaultPolynomialHeatCapacityValue(Index));
                }
            }

            /// <summary>
            /// Removes count values at the same index, because later values shift down after each
            /// removal.
            /// </summary>
            public void RemoveValues(int startIndex, int count)
            {
                for (var i = 0; i < count; i++)
                {
                    if (startIndex < Values.Count)
                    {
                        Values.RemoveAt(startIndex);
                    }
                }
            }

            /// <summary>
            /// Discards all values and refills componentCount entries with this term's default.
            /// </summary>
            public void ResetValues(int componentCount)
            {
                Values.Clear();
                for (var i = 0; i < componentCount; i++)
                {
                    Values.Add(DefaultPolynomialHeatCapacityValue(Index));
                }
            }
        }

        /// <summary>
        /// Holds the seven coefficient rows, terms 1 to 7, each with one value per component.
        /// </summary>
        private class CustomPolynomialHeatCapacityTable
        {
            public ObservableCollection<CustomPolynomialHeatCapacityRow> Items { get; } = new ObservableCollection<CustomPolynomialHeatCapacityRow>();

            /// <summary>
            /// Row seriesIndex holds element seriesIndex of each saved coefficient array, copied by
            /// position for the components both lists share. Null components and arrays too short
            /// for a term keep the row default.
            /// </summary>
            public static CustomPolynomialHeatCapacityTable FromComponents(ObservableCollection<CustomComponentEditor> components, IReadOnlyList<CustomComponent> existingComponents)
            {
                var result = new CustomPolynomialHeatCapacityTable();
                for (var seriesIndex = 0; seriesIndex < 7; seriesIndex++)
                {
                    var row = new CustomPolynomialHeatCapacityRow(seriesIndex + 1, components.Count);
                    if (existingComponents != null)
                    {
                        for (var i = 0; i < Math.Min(existingComponents.Count, components.Count); i++)
                        {
                            var existing = existingComponents[i];
                            if (existing?.PolynomialHeatCapacityCoefficients != null && existing.PolynomialHeatCapacityCoefficients.Length > seriesIndex)
                            {
                                row.Values[i] = existing.PolynomialHeatCapacityCoefficients[seriesIndex];
                            }
                        }
                    }

                    result.Items.Add(row);
                }

                return result;
            }
        }
    }
}
