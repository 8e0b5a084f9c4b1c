/*
 * Supplies the fixed text used by the about and disclaimer screens of the desktop and web front
 * ends. Base properties hold the publisher, author, version, title and link strings. The citation,
 * description and disclaimer properties build on these through string interpolation, so editing
 * one base value changes every text that uses it. Every member is expression-bodied or a method,
 * so the composed strings are rebuilt on each access. The web disclaimer concatenates the
 * description, a citation paragraph, a heading and the shared disclaimer body, and callers may
 * replace the citation link.
 */
using System;
using System.Linq;

namespace ThermoFAST
{
    public static class Info
    {
        public static string Publisher => "Fluid Research Group, Northfield University";

        public static string Authors => "Smith, J. A., Jones, K., Brown, L. M., & Taylor, R. S.";

        public static string LeadDevelopers => "Dr John A. Smith and Prof. Robert S. Taylor";

        public static string Contributors => "Karen Jones, Alex Morgan, Sam Lee, Chris Wong";

        public static string VersionString => "2.4.0-rc.1";

        public static int VersionYear => 2026;

        /// <summary>
        /// Adds a fixed release date in parentheses after the version string.
        /// </summary>
        public static string VersionWithDate => $"{VersionString} (2026-12-02)";

        public static string DesktopTitle => "ThermoFAST Desktop";

        /// <summary>
        /// Puts the version, prefixed with "v", in square brackets after the desktop title.
        /// </summary>
        public static string DesktopTitleWithVersion => $"{DesktopTitle} [v{VersionString}]";

        public static string DesktopUrl => "https://www.crc.example/software/thermofast/";

        /// <summary>
        /// Plain-text citation in this order: authors, year in parentheses, title, version, medium
        /// label, publisher and link.
        /// </summary>
        public static string DesktopCitation => $"{Authors} ({VersionYear}). {DesktopTitle} (Version {VersionString}) [Computer software]. {Publisher}. Available at: {DesktopUrl}";

        /// <summary>
        /// Same fields as the plain citation, but the title is wrapped in em and the link is an
        /// anchor whose text and target are both the desktop link.
        /// </summary>
        public static string DesktopCitationHtml => $"{Authors} ({VersionYear}). <em> {DesktopTitle} </em> (Version {VersionString}) [Computer software]. {Publisher}. Available at: <a href=\"{DesktopUrl}\">{DesktopUrl}</a>";

        public static string WebTitle => "ThermoFAST Web";

        public static string WebUrl => "https://web.crc.example";

        /// <summary>
        /// The web citations follow the desktop pattern, using the web title, the web link and a
        /// different medium label.
        /// </summary>
        public static string WebCitation => $"{Authors} ({VersionYear}). {WebTitle} (Version {VersionString}) [Web application]. {Publisher}. Available at: {WebUrl}";
        public static string WebCitationHtml => $"{Authors} ({VersionYear}). <em> {WebTitle} </em> (Version {VersionString}) [Web application]. {Publisher}. Available at:  <a href=\"{WebUrl}\">{WebUrl}</a>";

        /// <summary>
        /// This is a verbatim interpolated string, so its leading newline and indentation are part
        /// of the value; HTML rendering collapses them.
        /// </summary>
        public static string ThermoFASTDescriptionHtml => $@"
            <p>
                ThermoFAST is a specialized thermodynamic property package engineered for solid-liquid-vapour equilibrium calculations in mixtures relevant to hydrocarbon, CO<sub>2</sub> and hydrogen value chains.
            </p>
            <p><strong>Lead Developers:</strong> {LeadDevelopers}</p>
            <p><strong>Contributors:</strong> {Contributors}</p>
            <p><strong>Current Version:</strong> {VersionWithDate}</p>";

        /// <summary>
        /// The url is inserted as given into the href attribute. Doubled quotes in a verbatim
        /// string yield a single quote character.
        /// </summary>
        public static string CitationDescriptionHtml(string url) => $@"
            <p>
                Click <a href=""{url}"">here</a> for instructions on how to cite the use of ThermoFAST when preparing a journal article, thesis or professional report.
            </p>";

        /// <summary>
        /// The desktop version links through an application-specific scheme, while the web version
        /// uses a site-relative path.
        /// </summary>
        public static string CitationDescriptionDesktopHtml => CitationDescriptionHtml("app://citation");
        public static string CitationDescriptionWebHtml => CitationDescriptionHtml("/Home/About");

        public static string DisclaimerHeaderHtml => "<h4 style=\"text-align:center\">Disclaimer</h4>";

        /// <summary>
        /// This string is verbatim but not interpolated, so its link targets and organisation names
        /// are fixed text and do not come from the properties above.
        /// </summary>
        public static string DisclaimerCommonHtml => @"
            <p>
                <a href=""https://www.crc.example/software/thermofast/"">ThermoFAST</a> is a product of the
                <a href = ""https://www.research-group.example/"" > Fluid Research group</a> at
                <a href = ""https://www.northfield-university.example/"" > Northfield University</a> (NU), funded initially through the
                <a href = ""https://training-centre.example/"" > Example Training Centre</a> and subsequently through the
                <a href = ""https://www.crc.example/"" > Example Cooperative Research Centre</a>. Individual members of the
                <a href = ""https://industry-association.example/committees/research"" > Example Industry Association Research Committee</a> provided input
                during the development of ThermoFAST in the form of testing and suggestions for the user interface.
            </p>
            <p>
                Each person who uses or refers to ThermoFAST will need to make their own decisions based on consideration of their own
                internal best practices, recommendations, and engineering judgment. NU does not guarantee the accuracy, completeness,
                or efficacy of this software. Use of the information provided in this software is voluntary, and reliance on it should
                only be undertaken after an independent review of its accuracy, completeness, and efficacy.
            </p>
            <p>
                NU makes no representation, warranty, or guarantee in connection with this software and hereby expressly disclaims any
                liability or responsibility for loss or damage resulting from its use.
            </p>";

        /// <summary>
        /// Default web disclaimer, using the web citation paragraph.
        /// </summary>
        public static string DisclaimerWebHtml => GetDisclaimerWebHtml();

        public static string GetDisclaimerWebHtml(string? citationUrl = null)
        {
            // Only a null argument selects the built-in web citation link; any other value becomes
            // the link target.
            string citationSection = citationUrl == null ? CitationDescriptionWebHtml : CitationDescriptionHtml(citationUrl);
            // Sections are joined by newlines: the description, a blank line, the citation
            // paragraph, the heading, then the shared body.
            return $"{ThermoFASTDescriptionHtml}\n\n{citationSection}\n{DisclaimerHeaderHtml}\n{DisclaimerCommonHtml}";
        }

        /// <summary>
        /// The line breaks and leading indentation of this verbatim string stay in the value, so a
        /// plain-text display shows them unless the caller trims them.
        /// </summary>
        public static string Acknowledgements => @"This software tool was originally developed by Lisa Brown and Robert Taylor with support from the
            Australian Research Council through the Example Training Centre, IC150100019.
            Ongoing development is supported by the Example CRC. We also personally acknowledge Pat Green, Jo White, Max Black
            and Kim Grey for help with the development of ThermoFAST and literature data comparisons.";

    }
}
