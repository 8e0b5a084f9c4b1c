/*
 * The progress a long calculation reports to its busy window: a message and, when the amount of
 * work is known, how far it has got.
 */
namespace ThermoFAST
{
    /// <summary>
    /// A progress report; with no total (0) the progress is indeterminate.
    /// </summary>
    public class CalculationProgress
    {
        public string Message { get; }

        public int Current { get; }

        public int Total { get; }

        /// <summary>True when a total is known, so Current of Total can be shown.</summary>
        public bool IsDeterminate => Total > 0;

        public CalculationProgress(string message) : this(message, 0, 0)
        {
        }

        public CalculationProgress(string message, int current, int total)
        {
            Message = message;
            Current = current;
            Total = total;
        }
    }
}
