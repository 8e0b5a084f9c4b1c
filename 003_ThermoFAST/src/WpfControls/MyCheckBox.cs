using System.Windows;
using System.Windows.Controls;

namespace ThermoFAST.WpfControls
{
    public class MyCheckBox : CheckBox
    {
        static MyCheckBox()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(MyCheckBox), new FrameworkPropertyMetadata(typeof(MyCheckBox)));
        }
    }
}
