/*
 * Fills a TextBlock from the Sources property, keeping only sources that have a citation. Each
 * kept source becomes a Hyperlink showing its SourceLabel, with commas between links; a null or
 * filtered-empty list shows a dash. The inlines are cleared and rebuilt every time the Sources
 * property itself is assigned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using ThermoFAST.ModelSources;

namespace ThermoFAST.WpfControls
{
    /// <summary>
    /// Renders cited model sources as hyperlinked labels; without any, renders a dash.
    /// </summary>
    public sealed class SourceLinks : TextBlock
    {
        public static readonly DependencyProperty SourcesProperty =
            DependencyProperty.Register(
                nameof(Sources),
                typeof(IEnumerable<ModelSource>),
                typeof(SourceLinks),
                new PropertyMetadata(null, SourcesChanged));

        public IEnumerable<ModelSource> Sources
        {
            get => (IEnumerable<ModelSource>)GetValue(SourcesProperty);
            set => SetValue(SourcesProperty, value);
        }

        /// <summary>
        /// Example: sources labelled A (cited), B (uncited) and C (cited) render as "A, C". The
        /// separator goes before every link except the first, so there is no trailing comma.
        /// </summary>
        private static void SourcesChanged(DependencyObject target, DependencyPropertyChangedEventArgs args)
        {
            var linksView = (SourceLinks)target;
            linksView.Inlines.Clear();

            ModelSource[] sources = linksView.Sources
                ?.Where(source => source.HasCitation)
                .ToArray() ?? Array.Empty<ModelSource>();

            if (sources.Length == 0)
                linksView.Inlines.Add(new Run("-"));

            for (int index = 0; index < sources.Length; index++)
            {
                if (index > 0)
                    linksView.Inlines.Add(new Run(", "));

                // Each link carries its ModelSource as DataContext and has no NavigateUri set
                // here.
                linksView.Inlines.Add(new Hyperlink(new Run(sources[index].SourceLabel))
                {
                    DataContext = sources[index]
                });
            }
        }
    }
}
