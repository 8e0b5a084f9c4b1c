/*
 * Warns that an imported case holds binary interaction parameters that differ between a pair's two orders.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Asymmetric BIPs
    /// </summary>
    public class CopAsymmetricBips : Warning
    {
        public CopAsymmetricBips(string path)
            : base("The binary interaction parameters in \"" + path + "\" are not symmetric. The first value of each pair has been used.", "Asymmetric BIPs")
        {
        }
    }
}
