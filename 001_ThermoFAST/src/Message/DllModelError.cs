/*
 * Reports that the calculation engine rejected the mixture with the models chosen.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Model Error
    /// </summary>
    public class DllModelError : Error
    {
        public DllModelError()
            : base("The calculation engine rejected the mixture with the selected models. Check the components and models.", "Model Error")
        {
        }
    }
}
