/*
 * Warns that adding a component would pass the calculation engine's limit of 50.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Too Many Components
    /// </summary>
    public class TooManyComponents : Warning
    {
        public TooManyComponents()
            : base("The mixture cannot hold more than 50 components.", "Too Many Components")
        {
        }
    }
}
