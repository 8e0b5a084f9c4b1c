/*
 * Checks the static ComponentLookup searches against the built-in components: a synonym, a formula
 * or a CAS number each lead back to the same methane object that the calculator's component set
 * returns, with results keyed by the stored synonym or by component name.
 */
using System.Linq;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    public class ComponentLookupTests
    {
        [Fact]
        public void FindsABuiltinComponentBySynonymFormulaAndCasNumber()
        {
            var calculator = new TFCalculator(TFCalculator.HostApplication.Desktop);
            var methane = calculator.ComponentSet.FromName("Methane");

            var bySynonym = ComponentLookup.BySynonym("c1", caseSensitive: false);
            Assert.Same(methane, Assert.Single(bySynonym).Value);
            // The key is the stored spelling C1, not the query c1, so a case-insensitive match
            // reports the synonym as the data holds it.
            Assert.Equal("C1", bySynonym.Keys.Single());
            Assert.Empty(ComponentLookup.BySynonym("c1", caseSensitive: true));

            Assert.Same(methane, ComponentLookup.ByFormula("ch4", caseSensitive: false)["Methane"]);
            Assert.Same(methane, Assert.Single(ComponentLookup.ByCasRegistryNumber("74-82-8", caseSensitive: false)).Value);

            // Two components of one formula are both found, keyed by name.
            Assert.Equal(new[] { "Isobutane", "n-Butane" }, ComponentLookup.ByFormula("C4H10", caseSensitive: true).Keys.OrderBy(key => key));
            Assert.Empty(ComponentLookup.BySynonym("Unobtainium", caseSensitive: false));
        }
    }
}
