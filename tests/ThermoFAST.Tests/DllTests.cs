/*
 * Calls the engine wrapper directly, below the calculator, to check three things: built-in
 * constants read through BuiltinComponent, a two-component flash, and how bad input is refused.
 * Feed and flash calls run inside a DllOperation scope and return false with a queued message when
 * the engine refuses, while a bad index to a property getter throws instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;
using ThermoFAST.PureFluid;
using Xunit;

namespace ThermoFAST.Tests
{
    public class DllTests
    {
        [Fact]
        public void BuiltinComponentReadsItsConstantsFromTheDll()
        {
            // FromSynonym returns every match, here exactly one, and it is the same object that
            // FromName gives.
            BuiltinComponent carbonDioxide = BuiltinComponent.FromSynonym("co2").Single();
            Assert.Same(carbonDioxide, BuiltinComponent.FromName("Carbon Dioxide"));
            Assert.Equal((304.13, 7.377, 44.01), (Math.Round(carbonDioxide.CriticalTemperature, 2),
                Math.Round(carbonDioxide.CriticalPressure, 3), Math.Round(carbonDioxide.MolarMass, 2)));
            Assert.Equal((216.59, 0.518), (Math.Round(carbonDioxide.TriplePointTemperature, 2),
                Math.Round(carbonDioxide.TriplePointPressure, 3)));
            Assert.True(carbonDioxide.IsHydrateFormer);

            // The ideal-gas heat capacity at 298.15 K is 37.1 J/(mol K).
            double[] cp = carbonDioxide.PolynomialHeatCapacityCoefficients;
            Assert.Equal(7, cp.Length);
            // Sums a_i·T^i for i from 0 to 6 at 298.15 K, so the coefficients are in ascending
            // powers of T.
            Assert.InRange(cp.Select((a, i) => a * Math.Pow(298.15, i)).Sum(), 36.9, 37.4);
        }

        [Fact]
        public void FlashOfMethaneAndDecaneGivesVapourAndLiquidCompositions()
        {
            var messages = new Queue<Message.Message>();
            int[] ids = { BuiltinComponent.FromName("Methane").Id, BuiltinComponent.FromName("n-Decane").Id };
            // The using declaration keeps the engine scope open until the method returns, covering
            // every wrapper call below.
            using var operation = DllOperation.Enter();
            Assert.True(Wrapper.ResetUserFeed(messages));
            Assert.True(Wrapper.SetFeedBuiltinComponents(2, ids, new[] { false, false }, messages));
            Assert.True(Wrapper.SetFeedWeights(2, new[] { 1.0, 1.0 }, messages));

            Assert.True(Wrapper.Flash(1, 5, 300, out int roots, messages));
            // Two roots means two phases, reported as vapour then liquid.
            Assert.Equal(2, roots);
            Assert.Equal(new[] { "Vapour", "Liquid" }, new[] { Wrapper.GetPhaseString(1, 1), Wrapper.GetPhaseString(1, 2) });
            Assert.True(Wrapper.GetPhaseFlag(2, 1) && Wrapper.GetPhaseFlag(1, 2));
            // Feed components were given in the order methane then decane, so index 0 of each
            // phase vector is methane.
            double[] vapour = Wrapper.GetPhaseVector(1, 2, 1), liquid = Wrapper.GetPhaseVector(1, 2, 2);
            Assert.InRange(vapour[0], 0.99, 1);
            Assert.InRange(liquid[0], 0.1, 0.2);
            Assert.Equal(1, liquid.Sum(), 9);
        }

        [Fact]
        public void DllLicenceIsRefused()
        {
            Assert.False(Wrapper.LicenceValid());
        }

        [Fact]
        public void UnknownComponentIsRefused()
        {
            var messages = new Queue<Message.Message>();
            int methane = BuiltinComponent.FromName("Methane").Id;
            using var operation = DllOperation.Enter();
            Assert.True(Wrapper.ResetUserFeed(messages));

            // An id one past the number of built-in components is refused: the call returns false
            // and queues exactly one Error instead of throwing.
            Assert.False(Wrapper.SetFeedBuiltinComponents(1, new[] { BuiltinComponent.Items.Count + 1 }, new[] { false }, messages));
            Assert.IsAssignableFrom<Message.Error>(Assert.Single(messages));

            Assert.True(Wrapper.SetFeedBuiltinComponents(1, new[] { methane }, new[] { false }, messages));
            // A property getter behaves differently: asking for a second component when the feed
            // has one throws ArgumentException rather than queuing a message.
            Assert.Throws<ArgumentException>(() => Wrapper.GetComponentProperty(1, 2));
        }
    }
}
