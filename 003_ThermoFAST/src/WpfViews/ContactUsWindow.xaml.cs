/*
 * Shows two rows of contact icons plus an OK button. Each icon's left mouse-down handler passes
 * one fixed mailto or https address to Process.Start. On .NET Framework, a bare string there goes
 * through the shell, so the registered mail client or default browser opens it. The eight handlers
 * differ only in the address, and OK closes the window.
 */
using System.Diagnostics;
using System.Windows;
using System.Windows.Input;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Interaction logic for ContactUsWindow.
    /// </summary>
    public partial class ContactUsWindow : Window
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ContactUsWindow"/> class.
        /// </summary>
        public ContactUsWindow()
        {
            InitializeComponent();
        }

        private void ImageNorrivanEmail_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // A mailto address is opened by whatever mail handler the system has registered.
            // Nothing here catches an exception if no handler exists.
            Process.Start("mailto:first.author@university.example");
        }

        private void ImageNorrivanWebsite_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // An https address given to Process.Start opens in the default browser through the
            // shell.
            Process.Start("https://www.university.example/people/first-author/");
        }

        private void ImageNorrivanLinkedIn_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Process.Start("https://au.linkedin.com/in/first-author");
        }

        private void ImageNorrivanResearchGate_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Process.Start("https://www.researchgate.net/profile/First-Author");
        }

        private void ImageMayEmail_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Process.Start("mailto:second.author@university.example");
        }

        private void ImageMayWebsite_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Process.Start("https://www.university.example/people/second-author/");
        }

        private void ImageMayLinkedIn_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Process.Start("https://www.linkedin.com/in/second-author");
        }

        private void ImageMayResearchGate_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Process.Start("https://www.researchgate.net/profile/Second-Author");
        }

        private void ButtonOK_Click(object sender, RoutedEventArgs e)
        {
            // Closing is the only action here, and nothing is returned to the caller.
            Close();
        }
    }
}
