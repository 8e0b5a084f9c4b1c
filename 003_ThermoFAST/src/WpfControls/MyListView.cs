/*
 * A ListView whose default style is looked up by its own type rather than ListView's.
 */
using System.Windows;
using System.Windows.Controls;

namespace ThermoFAST.WpfControls
{
    public class MyListView : ListView
    {
        static MyListView()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MyListView), new FrameworkPropertyMetadata(typeof(MyListView)));
        }
    }
}
