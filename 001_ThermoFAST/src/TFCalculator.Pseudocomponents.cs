/*
 * The pseudocomponent calculator: the rows of the Pseudocomponent Editor and its batch,
 * characterisation and PINA windows, with the estimation of their properties.
 */
namespace ThermoFAST
{
    public partial class TFCalculator
    {
        private Pseudocomponents.Calculator pseudocomponentsCalculator;

        /// <summary>The pseudocomponent calculator, made on first use.</summary>
        public Pseudocomponents.Calculator PseudocomponentsCalculator => pseudocomponentsCalculator ??= new Pseudocomponents.Calculator(this);
    }
}
