/*
 * Warns that a mixture component alias was left blank.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Name Required
    /// </summary>
    public class EmptyMixtureComponentName : Warning
    {
        public EmptyMixtureComponentName()
            : base("A mixture component needs a name.", "Name Required")
        {
        }
    }
}
