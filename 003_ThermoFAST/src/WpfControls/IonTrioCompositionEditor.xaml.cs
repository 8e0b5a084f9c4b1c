/*
 * Lets the user build the Composition held in DataContext. Double-clicking an electrolyte or ion
 * in the available lists, or pressing Return on it, adds it; Remove buttons take rows out; a link
 * toggles the selection mode. Each action first commits pending grid and text box edits, and it
 * stops if any validation error remains. The control listens to the composition's Changed event
 * only while loaded and raises it again as CompositionChanged, moving the subscription whenever
 * DataContext changes.
 */
using System;
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using ThermoFAST.Electrolyte;
using ThermoFAST.Ion;
using ThermoFAST.IonTrio;

namespace ThermoFAST.WpfControls
{
    public partial class IonTrioCompositionEditor : UserControl
    {
        /// <summary>
        /// The composition currently subscribed to, kept so its handler can be removed when
        /// DataContext changes or the control unloads.
        /// </summary>
        private Composition composition;

        public event EventHandler CompositionChanged;

        /// <summary>
        /// Item template for concentrationInputs, which the XAML binds by element name.
        /// </summary>
        public static readonly DependencyProperty TotalInputTemplateProperty =
            DependencyProperty.Register(
                nameof(TotalInputTemplate),
                typeof(DataTemplate),
                typeof(IonTrioCompositionEditor));

        public DataTemplate TotalInputTemplate
        {
            get { return (DataTemplate)GetValue(TotalInputTemplateProperty); }
            set { SetValue(TotalInputTemplateProperty, value); }
        }

        public IonTrioCompositionEditor()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Always unhooks the previous composition first, so repeated Loaded or DataContextChanged
        /// events never attach the handler twice. It hooks the new one only when loaded, because
        /// DataContextChanged can fire before Loaded.
        /// </summary>
        private void Subscribe()
        {
            if (composition != null)
                composition.Changed -= Composition_Changed;

            composition = DataContext as Composition;
            if (composition != null && IsLoaded)
                composition.Changed += Composition_Changed;
        }

        private void Editor_Loaded(object sender, RoutedEventArgs e)
        {
            Subscribe();
        }

        private void Editor_Unloaded(object sender, RoutedEventArgs e)
        {
            if (composition != null)
                composition.Changed -= Composition_Changed;
        }

        private void Editor_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Subscribe();
        }

        private void Composition_Changed(object sender, EventArgs e)
        {
            CompositionChanged?.Invoke(this, EventArgs.Empty);
        }

        private void Available_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // ContainerFromElement finds the list item that contains the clicked element; a
            // double-click outside any item gives null and is ignored.
            var item = ItemsControl.ContainerFromElement(
                (ListView)sender, e.OriginalSource as DependencyObject) as ListViewItem;
            if (item == null)
                return;

            Add(item.DataContext);
            e.Handled = true;
        }

        private void Available_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Return)
                return;

            // SelectedItem is null when nothing is selected; Add then matches neither type and
            // does nothing.
            Add(((ListView)sender).SelectedItem);
            e.Handled = true;
        }

        /// <summary>
        /// Items that are neither an Electrolyte nor an Ion are ignored, and a null composition
        /// makes the add a no-op, though edits are still committed first.
        /// </summary>
        private void Add(object item)
        {
            if (!CommitEdits())
                return;

            if (item is Electrolyte.Electrolyte electrolyte)
                composition?.AddElectrolyte(electrolyte);
            else if (item is Ion.Ion ion)
                composition?.AddIon(ion);
        }

        /// <summary>
        /// Return pushes the text box value to its source at once instead of waiting for focus to
        /// leave, and the key is marked handled.
        /// </summary>
        private void ConcentrationInput_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Return)
                return;

            ((TextBox)sender).GetBindingExpression(TextBox.TextProperty)?.UpdateSource();
            e.Handled = true;
        }

        private void SelectionMode_Click(object sender, RoutedEventArgs e)
        {
            if (CommitEdits())
                composition?.ToggleSelectionMode();
        }

        private void Remove_Click(object sender, RoutedEventArgs e)
        {
            var row = ((Button)sender).DataContext as CompositionRow;
            // Committing and then cancelling ends any edit still open in either grid before the
            // row is removed, and cancel reloads the text inputs from their sources.
            CommitEdits();
            CancelEdits();
            composition?.Remove(row);
        }

        private void CancelEdits()
        {
            gridElectrolytes.CancelEdit(DataGridEditingUnit.Cell);
            gridElectrolytes.CancelEdit(DataGridEditingUnit.Row);
            gridIons.CancelEdit(DataGridEditingUnit.Cell);
            gridIons.CancelEdit(DataGridEditingUnit.Row);
            UpdateInputBindings(concentrationInputs, false);
        }

        public bool CommitEdits()
        {
            // A focused input may not have moved focus before the user clicks a toolbar
            // action. Commit both layers of its edit so the action uses the visible value.
            UpdateInputBindings(concentrationInputs, true);
            // The && chain short-circuits: a failed cell commit skips the later commits. HasErrors
            // searches the whole control, so one invalid input anywhere blocks the action.
            return gridElectrolytes.CommitEdit(DataGridEditingUnit.Cell, true)
                && gridElectrolytes.CommitEdit(DataGridEditingUnit.Row, true)
                && gridIons.CommitEdit(DataGridEditingUnit.Cell, true)
                && gridIons.CommitEdit(DataGridEditingUnit.Row, true)
                && !HasErrors(this);
        }

        /// <summary>
        /// Walks the visual tree recursively. When committing, only the TextBox that has keyboard
        /// focus pushes its text to the source; when cancelling, every TextBox reloads its text
        /// from its binding.
        /// </summary>
        private static void UpdateInputBindings(DependencyObject element, bool updateSource)
        {
            if (element is TextBox input)
            {
                BindingExpression expression = input.GetBindingExpression(TextBox.TextProperty);
                if (!updateSource)
                {
                    expression?.UpdateTarget();
                }
                else if (input.IsKeyboardFocused)
                {
                    expression?.UpdateSource();
                }
            }

            for (int index = 0; index < VisualTreeHelper.GetChildrenCount(element); index++)
                UpdateInputBindings(VisualTreeHelper.GetChild(element, index), updateSource);
        }

        /// <summary>
        /// Depth-first search that returns true at the first element, this control included, that
        /// WPF validation marks as having an error.
        /// </summary>
        private static bool HasErrors(DependencyObject element)
        {
            if (System.Windows.Controls.Validation.GetHasError(element))
                return true;

            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(element); i++)
            {
                if (HasErrors(VisualTreeHelper.GetChild(element, i)))
                    return true;
            }

            return false;
        }
    }
}
