/*
 * Code-behind for a control that stacks three images; the constructor only loads its markup.
 */
using System.Windows.Controls;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for AcknowledgementsContent.xaml
    /// </summary>
    public partial class AcknowledgementsContent : UserControl
    {
        public AcknowledgementsContent()
        {
            InitializeComponent();
        }
    }
}
