/*
 * Warns once that models are now chosen by hand.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Manual Model Selection
    /// </summary>
    public class ManualModelSelection : Warning
    {
        public ManualModelSelection()
            : base("Automatic model selection is off. The models chosen are used as they are, even where they do not suit the mixture.", "Manual Model Selection")
        {
        }
    }
}
