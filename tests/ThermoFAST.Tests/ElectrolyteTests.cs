/*
 * Checks the electrolyte table lookups: names and cation/anion symbols match regardless of case,
 * each electrolyte carries its ion ids and counts, and a miss returns null rather than throwing.
 */
using ThermoFAST.Electrolyte;
using Xunit;

namespace ThermoFAST.Tests
{
    public class ElectrolyteTests
    {
        [Fact]
        public void LookupByNameAndSymbolIgnoresCaseAndMissesGiveNull()
        {
            Electrolyte.Electrolyte sodiumChloride = Electrolyte.Electrolyte.FromName("SODIUM chloride");
            Assert.Same(sodiumChloride, Electrolyte.Electrolyte.FromSymbol("na+1/cl-1"));
            Assert.Equal((1, 40, 1, 1), (sodiumChloride.CationId, sodiumChloride.AnionId, sodiumChloride.CationCount, sodiumChloride.AnionCount));

            Electrolyte.Electrolyte calciumChloride = Electrolyte.Electrolyte.FromSymbol("Ca+2/Cl-1");
            Assert.Equal("Calcium Chloride", calciumChloride.Name);
            Assert.Equal(2, calciumChloride.AnionCount);

            Assert.Null(Electrolyte.Electrolyte.FromName("NaCl"));
            // The symbol must list the cation first; the reversed pair finds nothing.
            Assert.Null(Electrolyte.Electrolyte.FromSymbol("Cl-1/Na+1"));
        }
    }
}
