/*
 * Warns that the tuning grid search found no minimum.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// No Minimum Found
    /// </summary>
    public class TuningGridSearchNoMinimum : Warning
    {
        public TuningGridSearchNoMinimum()
            : base("The grid search found no minimum within the range. Widen the range or change the data.", "No Minimum Found")
        {
        }
    }
}
