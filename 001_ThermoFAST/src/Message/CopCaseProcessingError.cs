/*
 * Reports a failure while a case was imported, with the reason.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Case Import Error
    /// </summary>
    public class CopCaseProcessingError : Error
    {
        public CopCaseProcessingError(string detail)
            : base("The case could not be imported.\n\n" + detail, "Case Import Error")
        {
        }
    }
}
