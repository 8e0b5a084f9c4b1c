/*
 * Shows one ModelSource's citation, with an optional heading and a clickable web link, plus Copy
 * and Close buttons. Before binding, SeparateLegacyUrl moves a trailing http or https line out of
 * the citation text and into Url when Url is empty. TryGetWebAddress is the single rule, used both
 * there and in the constructor, for deciding whether a string counts as a web link.
 */
using System;
using System.Diagnostics;
using System.Windows;
using ThermoFAST.ModelSources;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Displays the complete citation of the source selected in the combobox.
    /// </summary>
    public partial class SourceCitationWindow : Window
    {
        /// <summary>
        /// The link row is shown only when Url parses as an absolute http or https address.
        /// Otherwise the whole row is collapsed.
        /// </summary>
        public SourceCitationWindow(ModelSource source)
        {
            InitializeComponent();
            // This must run before DataContext is set, so the bound citation text already excludes
            // the link line.
            source = SeparateLegacyUrl(source);
            DataContext = source;
            // A blank JessId hides the heading instead of leaving an empty bold line.
            if (string.IsNullOrWhiteSpace(source.JessId)) sourceHeading.Visibility = Visibility.Collapsed;
            if (TryGetWebAddress(source.Url, out var address))
            {
                urlLink.NavigateUri = address;
                urlText.Text = source.Url;
            }
            else
            {
                urlBlock.Visibility = Visibility.Collapsed;
            }
        }

        private static ModelSource SeparateLegacyUrl(ModelSource source)
        {
            // The source is returned unchanged when Url is already set or the citation is blank.
            // Only records with an empty Url and some citation text are split.
            if (!string.IsNullOrWhiteSpace(source.Url) || string.IsNullOrWhiteSpace(source.Citation)) return source;
            var body = source.Citation.TrimEnd();
            // Looks for the last newline after trimming trailing whitespace, so trailing blank
            // lines cannot make the final line empty. A one-line citation has no newline and is
            // left as is.
            int separator = body.LastIndexOf('\n');
            if (separator < 0) return source;
            var url = body.Substring(separator + 1).Trim();
            // The last line is moved only if it is an absolute http or https address. Example: a
            // citation whose last line is plain text, not a link, comes back unchanged.
            if (!TryGetWebAddress(url, out _)) return source;
            // Builds a new ModelSource instead of changing the one passed in. Its citation is the
            // text before the final line, with trailing whitespace removed, and its Url is the
            // final line.
            return new(source.SourceKey, body.Substring(0, separator).TrimEnd(), url, source.JessId);
        }

        /// <summary>
        /// Accepts only absolute addresses with the http or https scheme. Relative paths, file
        /// addresses and mailto addresses are rejected.
        /// </summary>
        private static bool TryGetWebAddress(string url, out Uri address) =>
            Uri.TryCreate(url, UriKind.Absolute, out address) &&
            (address.Scheme == Uri.UriSchemeHttp || address.Scheme == Uri.UriSchemeHttps);

        private void Url_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            // UseShellExecute opens the address in the default browser. Setting Handled keeps the
            // Hyperlink from trying to navigate inside the window.
            Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
            e.Handled = true;
        }

        /// <summary>
        /// Copies the text box contents, which after separation no longer include a moved link
        /// line.
        /// </summary>
        private void Copy_Click(object sender, RoutedEventArgs e) => Clipboard.SetText(citationText.Text);
        private void Close_Click(object sender, RoutedEventArgs e) => Close();
    }
}
