/*
 * Reports invalid pseudocomponent batch input as an error carrying the caller's reason unchanged.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Invalid Batch Input
    /// </summary>
    public class PseudocomponentBatchInputError : Error
    {
        public PseudocomponentBatchInputError(string reason)
            : base(reason, "Invalid Batch Input")
        {
        }
    }
}
