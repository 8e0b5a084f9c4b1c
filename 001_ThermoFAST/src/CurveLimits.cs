/*
 * The rule for the number of points of a curve or a map: a whole number between a minimum and a
 * maximum, and the text that states it.
 */
namespace ThermoFAST
{
    /// <summary>
    /// Checks point counts of curves and states the rule.
    /// </summary>
    public static class CurveLimits
    {
        /// <summary>True when the count lies between the minimum and the maximum, both included.</summary>
        public static bool IsPointCountValid(int value, int minimum, int maximum) => value >= minimum && value <= maximum;

        /// <summary>The rule as shown in tool tips and validation errors.</summary>
        public static string PointCountError(int minimum, string label, int maximum) =>
            $"{label} must be a whole number from {minimum} to {maximum}.";
    }
}
