/*
 * Warns that a job needs a mixture of two or more components.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Too Few Components
    /// </summary>
    public class NeedAtLeastTwoComponents : Warning
    {
        public NeedAtLeastTwoComponents()
            : base("The mixture needs at least two components.", "Too Few Components")
        {
        }
    }
}
