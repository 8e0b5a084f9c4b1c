/*
 * Hosts a fixed line of text describing what the program calculates.
 */
using System.Windows.Controls;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Main description
    /// </summary>
    public partial class ThermoFASTDescription : UserControl
    {
        public ThermoFASTDescription()
        {
            InitializeComponent();
        }
    }
}
