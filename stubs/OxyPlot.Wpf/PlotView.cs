/*
 * Stand-in for the OxyPlot.Wpf PlotView control, which no package registry serves. It holds the plot
 * model the windows give it and accepts their redraw requests, but draws nothing. The XAML namespace
 * http://oxyplot.org/wpf is mapped to this namespace so that the windows' oxy:PlotView elements resolve.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://oxyplot.org/wpf", "OxyPlot.Wpf")]

namespace OxyPlot.Wpf
{
    /// <summary>
    /// A plot control that keeps its plot model and draws nothing.
    /// </summary>
    public class PlotView : Control
    {
        /// <summary>
        /// Identifies the <see cref="Model"/> dependency property.
        /// </summary>
        public static readonly DependencyProperty ModelProperty =
            DependencyProperty.Register(nameof(Model), typeof(PlotModel), typeof(PlotView));

        /// <summary>
        /// The plot model shown by this view.
        /// </summary>
        public PlotModel Model
        {
            get => (PlotModel)GetValue(ModelProperty);
            set => SetValue(ModelProperty, value);
        }

        /// <summary>
        /// Asks for a redraw after the model's data changed; nothing is drawn.
        /// </summary>
        public void InvalidatePlot()
        {
            InvalidatePlot(true);
        }

        /// <summary>
        /// Asks for a redraw, with or without updating the model's data first; nothing is drawn.
        /// </summary>
        /// <param name="updateData">Whether the model's data should be updated before drawing.</param>
        public void InvalidatePlot(bool updateData)
        {
        }
    }
}
