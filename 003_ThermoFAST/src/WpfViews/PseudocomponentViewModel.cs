/*
 * Backs the pseudocomponent list view as a Caliburn.Micro Screen. It exposes a BindableCollection
 * of PseudocomponentModel rows and turns them into tab-separated text for pasting into a
 * spreadsheet, one line per row, choosing the column set by tab name.
 */
using Caliburn.Micro;

namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// Defines the VM for the view with a list of the pseudocomponents (WaxView).
    /// </summary>
    public class PseudocomponentViewModel : Screen
    {
        private BindableCollection<PseudocomponentModel> _pseudocomponents;

        /// <summary>
        /// Initializes a new instance of the <see cref="PseudocomponentViewModel"/> class.
        /// </summary>
        public PseudocomponentViewModel()
        {
            // The collection starts empty, not null, so ToClipboardString can run before any
            // collection is assigned.
            _pseudocomponents = new BindableCollection<PseudocomponentModel>();
        }

        /// <summary>
        /// Gets or sets a collection of pseudocomponents to be displayed on a tab apge.
        /// </summary>
        public BindableCollection<PseudocomponentModel> Pseudocomponent
        {
            get => _pseudocomponents;
            set
            {
                _pseudocomponents = value;
                // Only replacing the whole collection goes through this notification. Adding or
                // removing rows is signalled by the BindableCollection itself.
                NotifyOfPropertyChange(() => Pseudocomponent);
            }
        }

        /// <summary>
        /// Formats the <see cref="PseudocomponentModel"/> as tab-delimited text to paste into a spreadsheet.
        /// </summary>
        /// <param name="tab">The pseudocomponent tab to paste, either Standard or Extended.</param>
        /// <returns>Tab-delimited clipboard text.</returns>
        public string ToClipboardString(string tab = "Standard")
        {
            // Any tab value other than exactly "Standard" or "Extended" matches neither branch, so
            // the result is an empty string. The comparison is case-sensitive.
            var result = "";

            if (tab == "Standard")
            {
                // This header has 12 columns. The fields appended in the loop must keep the same
                // count and order, or the pasted values land under the wrong headings.
                result = "Component Name\tMole Fraction\tMolar Mass (g/mol)\tSpecific Gravity\tCarbon No.\tTb (K)\tTc (K)\tw\tPc (MPa)\tDc (mol/m^3)\tMelting T (K)\tH of Fusion (J/mol)";
                // Each row is prefixed with "\n" and there is no trailing newline. An empty
                // collection yields the header line alone. Example: two rows give a header, a
                // newline, row one, a newline, row two.
                foreach (var pseudocomponent in Pseudocomponent)
                    result += "\n" + pseudocomponent.ComponentName +
                       "\t" + Validation.FormatDouble(pseudocomponent.MoleFraction, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.MolarMass, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.SpecificGravity, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.CarbonNumber, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.TBoil, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.TCrit, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.Omega, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.PCrit, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.DCrit, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.TMelt, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.HFus, "");
            }
            else if (tab == "Extended")
            {
                // This header has 8 columns. The name and solid model columns are copied as raw
                // strings, while the numeric columns go through Validation.FormatDouble, in the
                // same order as the loop below.
                result = "Component Name" +
                         "\tSolid Formation Type" +
                         "\tCp of Fusion (J/mol/K)" +
                         "\tS/L Volume of Fusion (m^3)" +
                         "\tParaffin Mole Fraction" +
                         "\tIsoParaffin Mole Fraction" +
                         "\tNaphthene Mole Fraction" +
                         "\tAromatic Mole Fraction";
                foreach (var pseudocomponent in Pseudocomponent)
                    result += "\n" + pseudocomponent.ComponentName +
                       "\t" + pseudocomponent.SolidFormationName +
                        "\t" + Validation.FormatDouble(pseudocomponent.CPFus, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.VFus, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.ParaffinMoleFraction, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.IsoParaffinMoleFraction, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.NaphtheneMoleFraction, "") +
                       "\t" + Validation.FormatDouble(pseudocomponent.AromaticMoleFraction, "");
            }

            // Strings are concatenated with +=, so each row rebuilds the whole text built so far.
            return result;
        }
    }
}
