/*
 * Warns of a warning the calculation engine returned with its results: the body gives the code and
 * the engine's text, the diagnostic body the engine's text alone, so repeats of one warning can be
 * told apart from different ones.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Calculation Warning
    /// </summary>
    public class DllWarning : Warning
    {
        /// <summary>The engine's own text of the warning.</summary>
        public string DiagnosticBody { get; }

        public DllWarning(int warningCode, string diagnostic)
            : base("The calculation engine returned warning " + warningCode + ":\n" + diagnostic, "Calculation Warning")
        {
            DiagnosticBody = diagnostic;
        }
    }
}
