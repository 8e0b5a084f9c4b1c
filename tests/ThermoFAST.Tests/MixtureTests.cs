/*
 * Tests the user mixture of a TFCalculator built by Calculator from names and weights. Some tests
 * stay in managed code: normalising and balancing weights, pasting compositions and BIP tables as
 * tab-separated text, and finding model sources by key. Others hold DllOperation.Enter for the
 * whole test, send the feed with TrySetDllUserFeed and read results through Wrapper.
 * LiquidFirstFraction, a PT flash of the loaded feed, is the measure: it must move when a property
 * or BIP is changed and return when the change is cleared.
 */
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.ModelSources;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    public class MixtureTests
    {
        private static TFCalculator Calculator(params (string Name, double Weight)[] components)
        {
            // All components are added first, then CompleteAdding is called once.
            var calculator = new TFCalculator(null, null);
            foreach (var (name, weight) in components)
                calculator.UserMixture.AddComponent(BuiltinComponent.FromName(name), weight, false);
            calculator.UserMixture.CompleteAdding();
            return calculator;
        }

        /// <summary>Mole fraction of the first component in the liquid of a PT flash of the loaded feed.</summary>
        private static double LiquidFirstFraction(TFCalculator calculator)
        {
            // A failed flash, or a root count other than two, fails the test here before the phase
            // vector is read.
            Assert.True(Wrapper.Flash(1, 5, 300, out int roots, calculator.Messages));
            Assert.Equal(2, roots);
            return Wrapper.GetPhaseVector(1, 2, 2)[0];
        }

        [Fact]
        public void MixtureTakesAmountsAndNormalisesThem()
        {
            var mixture = Calculator(("Methane", 2), ("Ethane", 1), ("Propane", 1)).UserMixture;
            // Weights are kept as entered, so the total is 2 + 1 + 1 = 4 until Normalise divides
            // each by it, giving 0.5, 0.25 and 0.25.
            Assert.Equal(4, mixture.TotalWeight);

            mixture.Normalise();
            Assert.Equal(new[] { 0.5, 0.25, 0.25 }, mixture.Items.Select(c => c.Weight));

            mixture.Items[2].Weight = 0;
            // FillBalance gives the zeroed item what the others leave of 1: 1 − 0.5 − 0.25 = 0.25.
            mixture.FillBalance();
            Assert.Equal(0.25, mixture.Items[2].Weight, 12);
            Assert.Equal(1, mixture.TotalWeight, 12);
        }

        [Fact]
        public void CompositionCopiedAsTextPastesIntoAnotherMixture()
        {
            var source = Calculator(("Water", 0.1), ("Methane", 0.9));
            // Water is given a non-default CanFormSolid value, which the pasted mixture must
            // reproduce in its text.
            source.UserMixture.Items[0].CanFormSolid = true;
            var target = new TFCalculator(null, null);

            // An extra helium line is appended to the copied text. The target keeps only the
            // source's components, so its text equals the source's, and it posts one
            // ComponentSetDoesNotContainComponent message.
            target.UserMixture.PopulateFromString(source.UserMixture.ToString() + "\nHelium\tHelium\t0.5\tAll Pure Components\tFalse");
            Assert.Equal(source.UserMixture.ToString(), target.UserMixture.ToString());
            Assert.IsType<Message.ComponentSetDoesNotContainComponent>(Assert.Single(target.Messages));
        }

        [Fact]
        public void PastedNegativeAmountIsRefusedAsTypingRefusesIt()
        {
            var calculator = new TFCalculator(null, null);

            // The pasted text begins with a header row. The negative methane weight is stored as 0
            // and ethane keeps 1, with one message whose body matches the one typing posts.
            calculator.UserMixture.PopulateFromString("Alias\tComponent\tWeight\nMethane\tMethane\t-0.5\nEthane\tEthane\t1");
            calculator.UserMixture.PopulateComponentTables();

            Assert.Equal(new Message.InvalidNonNegativeParameter("Weighting").Body, Assert.Single(calculator.Messages).Body);
            Assert.Equal(new[] { 0.0, 1 }, calculator.UserMixture.Items.Select(c => c.Weight));
            Assert.Contains(calculator.UserMixture.BasicComponentProperties.Items, row => row.PropertyIndex == 5);
        }

        [Fact]
        public void PropertyOverrideReachesTheDllAndClearingRestoresIt()
        {
            // The using declaration holds DllOperation.Enter until the end of the test, around
            // every call into the DLL.
            using var operation = DllOperation.Enter();
            var calculator = Calculator(("Methane", 1), ("n-Decane", 1));
            var mixture = calculator.UserMixture;
            Assert.True(calculator.TrySetDllUserFeed());
            double builtin = LiquidFirstFraction(calculator);

            // As the component properties window does: fill the tables, edit, close.
            mixture.PopulateComponentTables();
            var criticalTemperature = mixture.BasicComponentProperties.Items.Single(row => row.PropertyIndex == 1);
            criticalTemperature.Values[0] = 250;
            // Editing the cell alone does not reach the DLL. UpdateComponentAttributeOverrides
            // records it as one override, and the feed must be sent again before
            // GetComponentProperty(1, 1) reads 250.
            mixture.UpdateComponentAttributeOverrides();
            Assert.Equal(1, mixture.ComponentOverrideCount);

            Assert.True(calculator.TrySetDllUserFeed());
            Assert.Equal(250, Wrapper.GetComponentProperty(1, 1));
            Assert.NotEqual(builtin, LiquidFirstFraction(calculator), 3);

            // The table value and the flash result come back without another TrySetDllUserFeed, so
            // clearing itself reaches the DLL.
            mixture.ClearComponentAttributeOverrides();
            Assert.Equal(190.564, mixture.BasicComponentProperties.Items.Single(row => row.PropertyIndex == 1).Values[0]);
            Assert.Equal(builtin, LiquidFirstFraction(calculator), 12);
        }

        [Fact]
        public void IdealHeatCapacityOverrideReachesTheDll()
        {
            using var operation = DllOperation.Enter();
            var calculator = Calculator(("Methane", 1), ("Ethane", 1));
            var mixture = calculator.UserMixture;
            mixture.PopulateComponentTables();
            var ethane = mixture.IdealHeatCapacityComponents.Single(c => c.Component == "Ethane");
            Assert.Equal(IdealHeatCapacityModel.Polynomial, ethane.Model);

            // A reference ideal part: Cp/R = 1 + 3 (one logarithmic term).
            ethane.ReferenceConstants[0].Value = 8.314462618;
            ethane.ReferenceConstants[1].Value = 305.32;
            // Room for one logarithmic term is made before its coefficient is set. The model
            // switch and the commit come last.
            ethane.ResizeReferenceTerms(IdealReferenceTermType.Logarithmic, 1);
            ethane.LogarithmicTerms[0].Coefficient = 3;
            ethane.SelectModel(IdealHeatCapacityModel.Reference);
            mixture.CommitIdealHeatCapacityOverrides();

            // After the feed is sent, the tables are filled again so that ResolvedAttributes shows
            // the reference model number in parameter 5. Vector 2 starts with the two constants
            // followed by 1 and 3, the term count and coefficient set above.
            Assert.True(calculator.TrySetDllUserFeed());
            mixture.PopulateComponentTables();
            var resolved = mixture.Items[1].ResolvedAttributes;
            Assert.Equal((int)IdealHeatCapacityModel.Reference, resolved.GetParameter(5));
            Assert.Equal(new[] { 8.314462618, 305.32, 1, 3 }, resolved.GetVector(2).Take(4));
            // Methane, the first component, is untouched and keeps the polynomial model.
            Assert.Equal(IdealHeatCapacityModel.Polynomial, mixture.IdealHeatCapacityComponents[0].Model);
        }

        [Fact]
        public void BipTablePastedAsTextIsReadBackAndBadTextIsRefused()
        {
            var calculator = Calculator(("Methane", 1), ("Ethane", 1), ("Propane", 1));
            var table = calculator.UserMixture.CubicBipVle;
            // Three components make three pairs, one row each.
            Assert.Equal(3, table.Items.Count);

            // The pasted row names the pair as Propane then Methane. Get with Methane then Propane
            // finds it, and ToString writes it back in that order, so a pair is one row whichever
            // way it is named.
            Assert.True(table.TryUpdateFromString("Component 1\tComponent 2\tC0\tC1\tTmin\tTmax\nPropane\tMethane\t0.025\t0.0001\t100\t400", out _));
            var row = table.Get(BuiltinComponent.FromName("Methane"), BuiltinComponent.FromName("Propane"));
            Assert.Equal((0.025, 0.0001, 100.0, 400.0), (row.C0, row.C1, row.Tmin, row.Tmax));
            Assert.Contains("Methane\tPropane\t0.025\t0.0001\t100\t400", table.ToString().Split('\n'));

            // A pair with a component not in the mixture is refused and named in the error, and
            // the earlier row keeps its values.
            Assert.False(table.TryUpdateFromString("Methane\tWater\t0.1\t0\t0\t0", out string error));
            Assert.Contains("Water", error);
            Assert.Equal(0.025, row.C0);
        }

        [Fact]
        public void NonCubicBipEditMovesTheFlashOfItsFluidModel()
        {
            using var operation = DllOperation.Enter();
            // Automatic selection is turned off in each case, so the model set here is the one the
            // DLL receives.
            foreach (var (model, first, second) in new[] { (Models.FluidModel.CpaPengRobinson, "Methane", "Water"),
                (Models.FluidModel.QuantumCorrectedPengRobinson, "Hydrogen", "Propane"), (Models.FluidModel.Gerg2008, "Methane", "Propane") })
            {
                var calculator = Calculator((first, 1), (second, 1));
                calculator.UserModels.AutomaticModelSelection = false;
                calculator.UserModels.FluidModel = model;
                Assert.True(calculator.TrySetDllUserFeed(false));
                double before = LiquidFirstFraction(calculator);

                // As the model's BIP window does: refresh, edit the pair, close.
                var mixture = calculator.UserMixture;
                // For Gerg2008 the Helmholtz binary table gets four coefficients. The other two
                // models get 0.1 as the first coefficient in their own table.
                if (model == Models.FluidModel.Gerg2008) Edit(mixture.HelmholtzBinary, new Bip.BipCoefficients(1, 0.9, 1, 1));
                else Edit(model == Models.FluidModel.CpaPengRobinson ? mixture.CpaBip : mixture.QccBipK, new Bip.BipCoefficients(0.1, 0, 0, 0));
                Assert.True(calculator.TrySetDllUserFeed());
                Assert.NotEqual(before, LiquidFirstFraction(calculator), 3);
            }

            // A two-component mixture has one pair, so Items[0] is that pair. The table is
            // refreshed before the edit and the overrides lookup is updated after it.
            static void Edit<T>(Bip.PairTable<T> table, Bip.BipCoefficients value) where T : Bip.PairRow, new()
            {
                table.Refresh();
                table.Items[0].Set(value);
                table.UpdateOverridesLookup();
            }
        }

        [Fact]
        public void AutomaticModelSelectionFollowsTheComponents()
        {
            using var operation = DllOperation.Enter();
            // The water-bearing feed ends on a Cpa-type model. The dry feed ends on the
            // PengRobinson78 instance itself, which Assert.Same checks by reference.
            var wet = Calculator(("Methane", 0.9), ("Water", 0.1));
            Assert.True(wet.TrySetDllUserFeed());
            Assert.Equal(Enum.FluidModelType.Cpa, wet.UserModels.FluidModel.Type);

            var dry = Calculator(("Methane", 0.8), ("Propane", 0.15), ("n-Decane", 0.05));
            Assert.True(dry.TrySetDllUserFeed());
            Assert.Same(Models.FluidModel.PengRobinson78, dry.UserModels.FluidModel);
            Assert.Equal(Enum.FluidModelType.Cubic, dry.UserModels.FluidModel.Type);
        }

        [Fact]
        public void ModelSourcesListTheIdealHeatCapacityAndSolidModelOfEachComponent()
        {
            using var operation = DllOperation.Enter();
            var calculator = Calculator(("Methane", 1), ("Carbon Dioxide", 1));
            var mixture = calculator.UserMixture;

            // As the Model Sources menu does before the window opens.
            mixture.RefreshModelSources();
            // Each component has exactly one ideal heat capacity source, and it has a citation.
            // The solid model sources that have citations list the components in mixture order.
            Assert.Equal(mixture.ComponentNames, mixture.IdealHeatCapacityComponents.Select(c => c.Component));
            Assert.All(mixture.IdealHeatCapacityComponents, c => Assert.True(Assert.Single(c.Sources).HasCitation));
            Assert.Equal(mixture.ComponentNames, mixture.ComponentSolidModelSources.Items.Where(s => s.HasCitation).Select(s => s.Component));
        }

        [Fact]
        public void ModelSourceIsFoundByKey()
        {
            var source = SourceCatalogue.Find("1976-PEN-ROB-0");
            Assert.True(source.HasCitation);
            Assert.Equal("Peng & Robinson 1976", source.SourceLabel);
            Assert.NotNull(SourceCatalogue.Find("2024-MAY-MAY-0"));
            // An unknown key gives null rather than throwing.
            Assert.Null(SourceCatalogue.Find("no such key"));
        }
    }
}
