/*
 * Checks single-point solid and hydrate calculations, and the hydrate inhibitor calculator, on
 * small mixtures built from built-in components. Mixtures come from a shared helper, and hydrate
 * melting temperatures from a helper that reuses the one HydrateCalculator, so settings such as
 * WaterActivity persist between calls. Tests find a solid's appearance temperature and then read
 * the solubility there, compare hydrate temperatures across pressure, brine strength and methanol,
 * and check that inputs with no freezing component or no water are refused.
 */
using System.Linq;
using ThermoFAST.HydrateInhibitor;
using ThermoFAST.Physical;
using ThermoFAST.PureFluid;
using Xunit;
using static ThermoFAST_Library_VB.PhaseTransitions;
using HydrateCalculationType = ThermoFAST.Hydrate.CalculationType;
using SolidCalculationType = ThermoFAST.Solid.CalculationType;

namespace ThermoFAST.Tests
{
    public class SolidsHydratesTests
    {
        private static TFCalculator Calculator(params (string Name, double Weight, bool CanFreeze)[] components)
        {
            var calculator = new TFCalculator(null, null);
            // Each tuple gives a component's name, weight and whether it can freeze.
            foreach (var (name, weight, canFreeze) in components)
                calculator.UserMixture.AddComponent(BuiltinComponent.FromName(name), weight, canFreeze);
            calculator.UserMixture.CompleteAdding();
            return calculator;
        }

        private static double HydrateTemperature(TFCalculator calculator, double pressure)
        {
            var hydrates = calculator.HydrateCalculator;
            // Any WaterActivity already set on this shared calculator stays in effect for this
            // run.
            hydrates.CalculationType = HydrateCalculationType.TMeltGivenP;
            hydrates.Pressure = pressure;
            Assert.True(hydrates.IsValid);
            hydrates.Run();
            // On failure, the queued message bodies are shown as the assertion text.
            Assert.True(hydrates.OutputValid, string.Join("; ", calculator.Messages.Select(m => m.Body)));
            return hydrates.Temperature;
        }

        [Fact]
        public void SolidAppearsOnCoolingWhereTheSoluteMeetsItsSolubility()
        {
            var calculator = Calculator(("n-Decane", 0.5, false), ("n-Hexadecane", 0.5, true));
            var solids = calculator.SolidCalculator;
            solids.CalculationType = SolidCalculationType.TGivenP;
            solids.Pressure = 1;
            Assert.True(solids.IsValid);
            solids.Run();
            Assert.True(solids.OutputValid);
            // Only n-hexadecane can freeze, so exactly one transition is expected.
            var transition = Assert.Single(solids.TransitionOutput.Items);
            Assert.Equal("n-Hexadecane", transition.Solid);
            Assert.InRange(transition.Temperature, 270, 291.3);
            // The link opens the pathway's description by name.
            Assert.Contains(BakerMayPathway.Items, pathway => pathway.Name == transition.Transition.OriginalString);

            solids.CalculationType = SolidCalculationType.SolubilityGivenPT;
            // At the temperature where the solid appears, the solute should just meet its
            // solubility, so the molar solubility should equal its feed fraction of 0.5.
            solids.Temperature = transition.Temperature;
            solids.Solute = calculator.UserMixture.Items[1];
            Assert.True(solids.IsValid);
            solids.Run();
            Assert.True(solids.OutputValid);
            Assert.Equal(0.5, solids.MolarSolubility, 3);
            // Hexadecane, at about 226 g/mol, is heavier than decane at about 142 g/mol, so half
            // the moles is about 226 / 368 ≈ 0.61 of the mass.
            Assert.InRange(solids.MassSolubility, 0.6, 0.7);
        }

        [Fact]
        public void SolubilityIsShownInTheCompositionUnitChosen()
        {
            var calculator = Calculator(("n-Decane", 0.5, false), ("n-Hexadecane", 0.5, true));
            // With mass fractions as the composition unit, Solubility must report the mass value,
            // and the result string must end with it after a tab.
            calculator.UserUnits.CompositionUnit = Unit.KilogramsPerKilogram;
            var solids = calculator.SolidCalculator;
            solids.CalculationType = SolidCalculationType.SolubilityGivenPT;
            solids.Pressure = 0.1;
            solids.Temperature = 280;
            solids.Solute = calculator.UserMixture.Items[1];
            solids.Run();
            Assert.True(solids.OutputValid);
            Assert.Equal(solids.MassSolubility, solids.Solubility);
            Assert.EndsWith("\t" + Validation.FormatDouble(solids.MassSolubility), solids.ResultString());
        }

        [Fact]
        public void MethaneHydrateMeltsHigherAtHigherPressureWithAWaterRichHydratePhase()
        {
            var calculator = Calculator(("Methane", 0.3, false), ("Water", 0.7, false));
            // A higher pressure must raise the melting temperature by more than 3 K.
            double low = HydrateTemperature(calculator, 5), high = HydrateTemperature(calculator, 10);
            Assert.InRange(low, 277, 283);
            Assert.True(high > low + 3);

            var hydrates = calculator.HydrateCalculator;
            Assert.True(hydrates.HaveHydrates);
            var composition = hydrates.PhaseCompositionOutput;
            // ColumnNames has one more entry than Fractions, so the subtraction turns a column
            // position into a fraction index. A missing column gives -2, which the next check
            // fails.
            int hydrate = System.Array.IndexOf(composition.ColumnNames, "Hydrate") - 1;
            Assert.True(hydrate > 0);
            var water = composition.Items.Single(row => row.ComponentName == "Water").Fractions[hydrate];
            Assert.InRange(water, 0.83, 0.87);
            // The hydrate column's fractions over all components must sum to 1, and the same index
            // must point to the hydrate phase in the phase-properties table.
            Assert.Equal(1, composition.Items.Sum(row => row.Fractions[hydrate]), 9);
            Assert.Equal((int)Enum.PhaseType.HydrateAndIce, hydrates.PhasePropertiesOutput.ColumnPhaseTypeIds[hydrate]);
        }

        [Fact]
        public void StrongerSodiumChlorideBrineHasLowerWaterActivityAndHydrateTemperature()
        {
            var calculator = Calculator(("Methane", 0.3, false), ("Water", 0.7, false));
            var inhibitor = calculator.HydrateInhibitorCalculator;
            // Each call overwrites slot 0 with sodium chloride at the given weight percent, sets
            // one electrolyte, and returns the computed water activity.
            double Activity(double percent)
            {
                inhibitor.ElectrolyteNames[0] = "Sodium Chloride";
                inhibitor.ElectrolyteConcentration[0] = percent;
                inhibitor.IUnitsElectrolytes = ConcentrationBasis.WeightPercent;
                inhibitor.NumberElectrolytes = 1;
                inhibitor.RunActivity();
                Assert.True(inhibitor.OutputValid);
                return inhibitor.WaterActivity;
            }
            double weak = Activity(5), strong = Activity(15);
            Assert.InRange(weak, 0.95, 0.99);
            Assert.True(strong < weak);

            // As the window's OK button hands the activity on.
            double pureWater = HydrateTemperature(calculator, 5);
            calculator.HydrateCalculator.WaterActivity = strong;
            Assert.True(HydrateTemperature(calculator, 5) < pureWater - 1);
        }

        [Fact]
        public void MethanolAddedAtAMassFractionLowersTheHydrateTemperature()
        {
            var calculator = Calculator(("Methane", 0.3, false), ("Water", 0.7, false));
            // This is taken before methanol is added, since AddToUserMixture changes the mixture
            // used by later runs.
            double uninhibited = HydrateTemperature(calculator, 5);
            var inhibitor = calculator.HydrateInhibitorCalculator;
            inhibitor.Inhibitor = BuiltinComponent.FromName(inhibitor.HydrateInhibitors[0]);
            inhibitor.Basis = UnitBasis.Mass;
            inhibitor.Fraction = 0.2;
            inhibitor.AddToUserMixture();

            var items = calculator.UserMixture.Items;
            var methanol = items.Single(c => c.Name == "Methanol");
            // On a mass basis, methanol's mass (weight times molar mass) must be 0.2 of the
            // mixture's total mass.
            Assert.Equal(0.2, methanol.Weight * methanol.MolarMass / items.Sum(c => c.Weight * c.MolarMass), 9);
            // The added component must also appear among the selected components.
            Assert.Contains(methanol.FluidComponent, calculator.SelectedComponents.Items);
            Assert.True(HydrateTemperature(calculator, 5) < uninhibited - 5);
        }

        [Fact]
        public void InputsWithoutAFreezingComponentOrWithoutWaterAreRefused()
        {
            // Neither component can freeze, so IsValid refuses the input and queues exactly one
            // message.
            var calculator = Calculator(("n-Decane", 0.5, false), ("n-Hexadecane", 0.5, false));
            calculator.SolidCalculator.Pressure = 1;
            Assert.False(calculator.SolidCalculator.IsValid);
            Assert.Contains("Can Freeze", Assert.Single(calculator.Messages).Body);

            // Methane alone has no water, so the hydrate input is refused with one message.
            calculator = Calculator(("Methane", 1, false));
            calculator.HydrateCalculator.Pressure = 5;
            Assert.False(calculator.HydrateCalculator.IsValid);
            Assert.Contains("water", Assert.Single(calculator.Messages).Body);
        }
    }
}
