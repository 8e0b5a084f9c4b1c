/*
 * Warns that a second form of hydrogen was added to the mixture.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Hydrogen Already Present
    /// </summary>
    public class HydrogenAlreadyPresent : Warning
    {
        public HydrogenAlreadyPresent()
            : base("The mixture already holds a form of hydrogen. Only one of hydrogen, equilibrium hydrogen, ortho- and para-hydrogen may be used.", "Hydrogen Already Present")
        {
        }
    }
}
