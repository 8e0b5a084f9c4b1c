/*
 * Reports an error of the calculation engine, with its error code where one is known.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Calculation Error
    /// </summary>
    public class DllError : Error
    {
        public DllError()
            : base("The calculation engine reported an error. No results are available.", "Calculation Error")
        {
        }

        public DllError(int errorCode)
            : base("The calculation engine reported error " + errorCode + ". No results are available.", "Calculation Error")
        {
        }
    }
}
