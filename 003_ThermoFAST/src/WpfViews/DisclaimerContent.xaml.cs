/*
 * Shows the disclaimer text, and its links open in the system browser instead of navigating inside
 * the control.
 */
using System;
using System.Windows;
using System.Windows.Navigation;

namespace ThermoFAST.WpfViews;

public partial class DisclaimerContent
{
    public DisclaimerContent()
    {
        this.InitializeComponent();
    }

    /// <summary>
    /// Open website with the system default browser.
    /// </summary>
    private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
    {
        // With UseShellExecute, the shell opens the address with its registered handler. Marking
        // the event handled stops any in-place navigation.
        System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
        e.Handled = true;
    }
}
