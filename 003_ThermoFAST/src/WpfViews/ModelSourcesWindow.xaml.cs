/*
 * Shows, per tab, which published sources back each parameter of the current user mixture, and
 * opens a citation dialog when one is clicked. The constructor builds the XAML tree and then fills
 * five read-only grids from the mixture's source collections. Each row carries a Sources array
 * that the shared SourcesTemplate renders as hyperlinks. Those hyperlinks have no handler of their
 * own, so their Click event bubbles to a window-level handler that reads the clicked ModelSource
 * from the link's DataContext.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using ThermoFAST;
using ThermoFAST.Mixture;
using ThermoFAST.ModelSources;
using ThermoFAST.Utility;
using ThermoFAST.WpfControls;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Model source information
    /// </summary>
    public partial class ModelSourcesWindow : Window
    {
        /// <summary>
        /// Kept so the copy button can re-read the mixture's source collections after construction.
        /// </summary>
        private readonly TFCalculator controller;

        public ModelSourcesWindow(TFCalculator controller)
        {
            this.controller = controller;
            DataContext = new { controller };
            InitializeComponent();
            // Registered on the window so that every templated hyperlink in every grid reaches
            // Source_Click, since the template wires no handler per item.
            AddHandler(Hyperlink.ClickEvent, new RoutedEventHandler(Source_Click));
            // Must follow InitializeComponent, because the named grids do not exist before it.
            InitializeDataGrid();
        }

        private void InitializeDataGrid()
        {
            // The groupings below use anonymous-type keys, which compare by value. For binary
            // parameters the pair is ordered, so (A, B) and (B, A) form separate rows.
            var mixture = controller.UserMixture;

            // Mixture source data
            dataGridMixturePropertiesSource.ItemsSource = mixture.MixtureModelSources.Items
                .GroupBy(row => new { row.Property, row.Value })
                .Select(group => new
                {
                    group.Key.Property, group.Key.Value, Sources = Sources(group)
                })
                .ToArray();

            // Fluid component source data
            dataGridComponentEosSource.ItemsSource = mixture.ComponentFluidModelSources.Items
                .GroupBy(row => row.Component)
                .Select(group => new { Component = group.Key, Sources = Sources(group) })
                .ToArray();

            // Solid component source data
            dataGridComponentSolid.ItemsSource = mixture.ComponentSolidModelSources.Items
                .GroupBy(row => row.Component)
                .Select(group => new { Component = group.Key, Sources = Sources(group) })
                .ToArray();

            // Binary parameter source data
            dataGridBinaryParameterSource.ItemsSource = mixture.BinaryModelSources.Items
                .GroupBy(row => new { row.Component1, row.Component2 })
                .Select(group => new { group.Key.Component1, group.Key.Component2, Sources = Sources(group) })
                .ToArray();

            // These rows take each component's sources as they are, without the citation filter
            // and deduplication of Sources, so uncited entries can appear here; Source_Click
            // ignores them.
            dataGridIdealHeatCapacityModels.ItemsSource = mixture.IdealHeatCapacityComponents
                .Select(row => new { row.Component, row.ModelName, Sources = row.Sources.ToArray() })
                .ToArray();
        }

        /// <summary>
        /// Source citations
        /// </summary>
        private static ModelSource[] Sources(System.Collections.Generic.IEnumerable<ModelSource> rows)
        {
            // Drops rows without a citation, then keeps the first row for each SourceKey. Example:
            // keys A, A, B where only the second A and B are cited give [second A, B]. A group
            // with no cited rows gives an empty array and an empty Sources cell.
            return rows.Where(row => row.HasCitation)
                .GroupBy(row => row.SourceKey)
                .Select(group => group.First())
                .ToArray();
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e) { this.Close(); }

        /// <summary>
        /// Handle unexpected but possible event where the window is closed via the system menu
        /// </summary>
        private void Window_Closed(object sender, EventArgs e)
        {
            // The null-conditional call covers the case where no main window is set.
            Application.Current.MainWindow?.Focus();
        }

        private void ButtonCopyData_Click(object sender, RoutedEventArgs e)
        {
            if (tabItemIdealHeatCapacityModels.IsSelected)
            {
                // Builds tab-separated text here instead of using ToString: a header line, then
                // one line per component with its source labels joined by ", ". The return keeps
                // the later tab checks from running.
                Clipboard.SetText("Component\tModel\tSource\n" + string.Join("\n",
                    controller.UserMixture.IdealHeatCapacityComponents.Select(c =>
                        c.Component + "\t" + c.ModelName + "\t"
                            + string.Join(", ", c.Sources.Select(source => source.SourceLabel)))));
                return;
            }

            // Copy table to clipboard based on the selected tab
            if (tabItemModelSourcesMixture.IsSelected)
            {
                // The other tabs copy each collection's own ToString text; if none of the listed
                // tabs is selected, nothing is copied.
                Clipboard.SetText(controller.UserMixture.MixtureModelSources.ToString());
                Misc.ProcessMessage(new Message.CopiedToClipboard());
            }
            else if (tabItemModelSourcesComponentFluid.IsSelected)
            {
                Clipboard.SetText(controller.UserMixture.ComponentFluidModelSources.ToString());
                Misc.ProcessMessage(new Message.CopiedToClipboard());
            }
            else if (tabItemModelSourcesComponentSolid.IsSelected)
            {
                Clipboard.SetText(controller.UserMixture.ComponentSolidModelSources.ToString());
                Misc.ProcessMessage(new Message.CopiedToClipboard());
            }
            else if (tabItemModelSourcesBIPs.IsSelected)
            {
                Clipboard.SetText(controller.UserMixture.BinaryModelSources.ToString());
                Misc.ProcessMessage(new Message.CopiedToClipboard());
            }
        }

        /// <summary>
        /// Show citation for the reference
        /// </summary>
        private void Source_Click(object sender, RoutedEventArgs e)
        {
            // OriginalSource is the Hyperlink itself, whose DataContext is the ModelSource item
            // supplied by the template's ItemsControl.
            if ((e.OriginalSource as FrameworkContentElement)?.DataContext is ModelSource source
                && source.HasCitation)
            {
                var window = new SourceCitationWindow(source) { Owner = this };
                window.ShowDialog();
            }
            // Marked handled even for uncited sources, so the click goes no further up the tree.
            e.Handled = true;
        }
    }
}
