/*
 * Checks every electrolyte against the ion list: both ion ids exist, the symbols agree, and the
 * charges balance, as in 1·(+2) + 2·(−1) = 0 for a 1:2 salt.
 */
using System.Linq;
using Xunit;

namespace ThermoFAST.Tests
{
    public class IonTests
    {
        [Fact]
        public void EveryElectrolyteSplitsIntoCatalogueIonsOfTheSameIdAndIsNeutral()
        {
            // ToDictionary throws on a repeated id, so ion ids must be unique.
            var ions = Ion.Ion.Items.ToDictionary(ion => ion.Id);
            Assert.Equal(ions.Count, Ion.Ion.Items.Count);
            foreach (var electrolyte in Electrolyte.Electrolyte.Items)
            {
                var cation = ions[electrolyte.CationId];
                var anion = ions[electrolyte.AnionId];
                Assert.Equal(electrolyte.CationSymbol, cation.Symbol);
                Assert.Equal(electrolyte.AnionSymbol, anion.Symbol);
                Assert.Equal(0, electrolyte.CationCount * cation.Charge + electrolyte.AnionCount * anion.Charge);
            }
        }
    }
}
