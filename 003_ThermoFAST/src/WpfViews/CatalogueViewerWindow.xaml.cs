/*
 * Holds one plotted point: its X and Y coordinates and the text shown for that point as tracker
 * text.
 */
using OxyPlot;
using System.Windows;
using ThermoFAST.Message;
using ThermoFAST.PureFluid;
using ThermoFAST.WpfControls;

namespace ThermoFAST.WpfViews
{
    internal sealed class CatalogueScatterItem
    {
        public double X { get; set; }
        public double Y { get; set; }
        public string TrackerText { get; set; }
    }
}
