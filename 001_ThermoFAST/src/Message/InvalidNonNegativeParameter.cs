/*
 * Warns that a parameter which cannot be negative was given a negative or invalid value.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Invalid Value
    /// </summary>
    public class InvalidNonNegativeParameter : Warning
    {
        public InvalidNonNegativeParameter(string parameterName)
            : base(parameterName + " must be a number not less than zero.", "Invalid Value")
        {
        }
    }
}
