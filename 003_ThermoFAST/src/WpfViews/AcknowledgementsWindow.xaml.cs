/*
 * Shows the acknowledgements content above an OK button. The image handlers open contact and
 * profile links for two contributors through the shell.
 */
using System.Diagnostics;
using System.Windows;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for AcknowledgementsWindow.xaml
    /// </summary>
    public partial class AcknowledgementsWindow : Window
    {
        public AcknowledgementsWindow()
        {
            InitializeComponent();
        }

        /// <summary>
        /// On .NET Framework, Process.Start with a URI string uses shell execution, so the
        /// registered mail handler opens the address. Any exception from Process.Start propagates
        /// from this handler.
        /// </summary>
        private void ImageNorrivanEmail_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("mailto://contributor.one@research-group.example");
        }

        /// <summary>
        /// Opens the contributor's page in the default browser through the same shell execution.
        /// </summary>
        private void ImageNorrivanWebsite_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("https://www.research-group.example/people/contributor-one/");
        }

        private void ImageNorrivanLinkedIn_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("https://www.linkedin.com/in/contributor-one");
        }

        private void ImageNorrivanResearchGate_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("https://www.researchgate.net/profile/Contributor-One");
        }
        /// <summary>
        /// These four handlers mirror the four above for the second contributor: mail, web page,
        /// LinkedIn and ResearchGate.
        /// </summary>
        private void ImageMayEmail_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("mailto://contributor.two@research-group.example");
        }

        private void ImageMayWebsite_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("https://www.research-group.example/people/contributor-two/");
        }

        private void ImageMayLinkedIn_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("https://www.linkedin.com/in/contributor-two");
        }

        private void ImageMayResearchGate_MouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            Process.Start("https://www.researchgate.net/profile/Contributor-Two");
        }
        /// <summary>
        /// Closes only this window; nothing is saved or returned.
        /// </summary>
        private void ButtonOK_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
