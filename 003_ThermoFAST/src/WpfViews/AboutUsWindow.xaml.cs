/*
 * Shows the about dialog. The constructor binds three text values from Info to the window, each
 * image handler hands a fixed mail or web address to the shell through Process.Start, and three
 * handlers open the disclaimer, citation and contact dialogs modally.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Input;

namespace ThermoFAST.WpfViews
{
    public partial class AboutUsWindow : Window
    {
        public AboutUsWindow()
        {
            this.InitializeComponent();
            // The anonymous type's property names must match the binding paths leadDevelopers,
            // contributors and versionWithDate in the markup. WPF reads them by reflection, so
            // renaming either side leaves that text blank without an exception.
            this.DataContext = new { leadDevelopers = Info.LeadDevelopers, contributors = Info.Contributors, versionWithDate = Info.VersionWithDate };
        }

        /// <summary>
        /// Process.Start with a single string uses the shell on .NET Framework, so the system's
        /// default mail client or browser opens the address. If nothing is registered to handle it,
        /// the exception is thrown from this handler.
        /// </summary>
        private void ImageNorrivanEmail_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start("mailto://first.developer@university.example");
        private void ImageNorrivanWebsite_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start(@"https://www.university.example/people/first-developer/");
        private void ImageNorrivanLinkedIn_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start(@"https://au.linkedin.com/in/first-developer");
        private void ImageNorrivanResearchGate_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start(@"https://www.researchgate.net/profile/First-Developer");

        private void ImageMayEmail_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start("mailto://second.developer@university.example");
        private void ImageMayWebsite_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start(@"https://www.university.example/people/second-developer/");
        private void ImageMayLinkedIn_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start(@"https://www.linkedin.com/in/second-developer");
        private void ImageMayResearchGate_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
            => Process.Start(@"https://www.researchgate.net/profile/Second-Developer");

        private void ButtonOK_Click(object sender, RoutedEventArgs e)
            => this.Close();

        /// <summary>
        /// ShowDialog blocks here until the disclaimer closes. No Owner is assigned to the child
        /// window, and the same holds for the citation and contact dialogs.
        /// </summary>
        private void Disclaimer_Click(object sender, RoutedEventArgs e)
        {
            DisclaimerWindow window = new DisclaimerWindow();
            window.ShowDialog();
        }
        private void HowToCite_Click(object sender, RoutedEventArgs e)
        {
            HowToCiteWindow window = new HowToCiteWindow();
            window.ShowDialog();
        }
        private void ContactInfo_Click(object sender, RoutedEventArgs e)
        {
            ContactUsWindow window = new ContactUsWindow();
            window.ShowDialog();
        }
    }
}
