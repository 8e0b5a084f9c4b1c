/*
 * Shows the desktop and web citations for the software, filled from `Info` strings through an
 * anonymous data context. It copies either citation to the clipboard as an HTML fragment paired
 * with the plain-text version, reports the copy through a message, and opens citation links
 * outside the window.
 */
using System.Windows;
using System.Windows.Navigation;
using ThermoFAST.Message;
using ThermoFAST.Utility;

namespace ThermoFAST.WpfViews
{
    public partial class HowToCiteWindow : Window
    {
        public HowToCiteWindow()
        {
            InitializeComponent();

            // Populate the window with citation strings
            DataContext = new
            {
                Authors = Info.Authors,
                VersionYear = Info.VersionYear,
                VersionString = Info.VersionString,
                DesktopTitle = Info.DesktopTitle,
                DesktopUrl = Info.DesktopUrl,
                WebTitle = Info.WebTitle,
                WebUrl = Info.WebUrl,
                Publisher = Info.Publisher
            };
        }

        public string CitationText => Info.DesktopCitation;

        #region Events

        private void ButtonCopyDesktop_Click(object sender, RoutedEventArgs e)
        {
            // The HTML fragment keeps formatting when pasted into rich editors, while the plain
            // `DesktopCitation` text serves targets that only accept text.
            HtmlTools.CopyHtmlFragmentToClipboard(Info.DesktopCitationHtml, Info.DesktopCitation);
            Misc.ProcessMessage(new CopiedToClipboard());
        }

        private void ButtonCopyWeb_Click(object sender, RoutedEventArgs e)
        {
            // Same copy path as the desktop button, but with the web title and web URL variant of
            // the citation.
            HtmlTools.CopyHtmlFragmentToClipboard(Info.WebCitationHtml, Info.WebCitation);
            Misc.ProcessMessage(new CopiedToClipboard());
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e) => Close();

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            // Shell execution hands the URL to the system's default handler, since a plain
            // `Window` has no navigation host to follow the hyperlink itself.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri)
                                                 {
                                                     UseShellExecute = true
                                                 });

            // Marking the event handled stops WPF from also trying to navigate inside the window.
            e.Handled = true;
        }

        #endregion Events
    }
}
