/*
 * The coefficients of one binary interaction parameter between two components: up to four values
 * in the order the engine's pair vector takes them (only the first is used by a constant kij).
 */
namespace ThermoFAST.Bip
{
    /// <summary>
    /// The four coefficients of one pair's binary interaction parameter.
    /// </summary>
    public class BipCoefficients
    {
        /// <summary>First coefficient (the constant kij).</summary>
        public double K1 { get; set; }

        /// <summary>Second coefficient.</summary>
        public double K2 { get; set; }

        /// <summary>Third coefficient.</summary>
        public double K3 { get; set; }

        /// <summary>Fourth coefficient.</summary>
        public double K4 { get; set; }

        /// <summary>
        /// Builds the coefficients from their four values.
        /// </summary>
        public BipCoefficients(double k1, double k2, double k3, double k4)
        {
            K1 = k1;
            K2 = k2;
            K3 = k3;
            K4 = k4;
        }

        /// <summary>
        /// Copies another set of coefficients.
        /// </summary>
        public BipCoefficients(BipCoefficients other)
            : this(other.K1, other.K2, other.K3, other.K4)
        {
        }

        /// <summary>
        /// The four values in engine order.
        /// </summary>
        public double[] ToArray() => new[] { K1, K2, K3, K4 };
    }
}
