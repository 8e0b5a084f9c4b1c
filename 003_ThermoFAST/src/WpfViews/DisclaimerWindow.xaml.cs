/*
 * Disclaimer dialog showing the disclaimer text of DisclaimerContent; its OK button closes it and
 * its licence hyperlink opens the end user license agreement through Documentation.ShowEula.
 */
using System.Windows;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
  public partial class DisclaimerWindow : Window
  {
    public DisclaimerWindow()
    {
      InitializeComponent();
    }

    private void ButtonOK_Click(object sender, RoutedEventArgs e)
    {
      Close();
    }

    private void Eula_Click(object sender, RoutedEventArgs e) => Documentation.ShowEula();
  }
}
