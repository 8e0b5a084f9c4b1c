/*
 * Puts formatted text on the clipboard: an HTML fragment in the clipboard's HTML format (a header
 * of UTF-8 byte offsets before the document), together with the plain text for targets that take
 * only text.
 */
using System.Text;
using System.Windows;

namespace ThermoFAST.Utility
{
    /// <summary>
    /// HTML on the clipboard.
    /// </summary>
    public static class HtmlTools
    {
        private const string Header = "Version:0.9\r\nStartHTML:{0:D10}\r\nEndHTML:{1:D10}\r\nStartFragment:{2:D10}\r\nEndFragment:{3:D10}\r\n";
        private const string Start = "<html><body>\r\n<!--StartFragment-->";
        private const string End = "<!--EndFragment-->\r\n</body></html>";

        /// <summary>Copies the fragment as HTML and the plain text as text, in one clipboard entry.</summary>
        public static void CopyHtmlFragmentToClipboard(string html, string plainText)
        {
            // The header has the same length whatever its numbers, so the offsets can be taken
            // from a header written with zeros.
            int headerLength = Encoding.UTF8.GetByteCount(string.Format(Header, 0, 0, 0, 0));
            int startFragment = headerLength + Encoding.UTF8.GetByteCount(Start);
            int endFragment = startFragment + Encoding.UTF8.GetByteCount(html);
            int endHtml = endFragment + Encoding.UTF8.GetByteCount(End);
            var data = new DataObject();
            data.SetData(DataFormats.Html, string.Format(Header, headerLength, endHtml, startFragment, endFragment) + Start + html + End);
            data.SetData(DataFormats.UnicodeText, plainText);
            Clipboard.SetDataObject(data, true);
        }
    }
}
