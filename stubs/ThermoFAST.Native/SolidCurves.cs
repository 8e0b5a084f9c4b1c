/*
 * Stand-in for the native calculation DLL: solid–fluid equilibrium of the current feed at a
 * pressure and temperature, as the curves along a p–T path take it. Each component allowed to
 * precipitate (one that may freeze, Solids.cs, and that the caller lets form a solid) forms its
 * pure solid: as much of it leaves the fluid as brings its liquid mole fraction, from the
 * Wilson K-values and Rachford–Rice of the fluid left, down to its solubility (Solids.cs: the
 * ideal one over the kᵢⱼ factor γ²); with several solids the amounts are found in turn until they
 * settle. The phases of the result are the fluid phases and one "Solid" per solid formed, with
 * amounts as shares of the feed. The freezing propensity of a component is ln(x / xsat) in the
 * liquid of the feed's own flash: above zero the fluid is supersaturated in it, so it would freeze.
 */
using System;
using System.Linq;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>
        /// Solid–fluid flash of the feed at pressure (MPa) and temperature (K); solidFormers holds
        /// 1 for each feed position whose component may precipitate. Sets the phases of the result
        /// (fluid phases first, then the solids); phaseCount gives their number.
        /// </summary>
        public static void tf_solid_fluid_flash_c(ref double pressure, ref double temperature, int[] solidFormers,
            ref int phaseCount, ref int error)
        {
            phaseCount = 0;
            error = CheckState(pressure, temperature);
            if (error == 0 && solidFormers.Length < State.Feed.Count) error = InvalidArgument;
            if (error != 0) return;
            double p = pressure, t = temperature;
            double[] z = State.Weights, solid = new double[z.Length];
            var formers = Enumerable.Range(0, z.Length).Where(i => solidFormers[i] == 1 && MayFreeze(i) && z[i] > 0).ToList();
            double Saturation(int i) => FluidLiquid(z.Select((zi, j) => zi - solid[j]).ToArray(), p, t, out _)[i] / SolidSolubility(i, t);
            for (int sweep = 0; sweep < (formers.Count > 1 ? 30 : 1); sweep++)
                foreach (int i in formers)
                {
                    solid[i] = 0;
                    if (Saturation(i) <= 1) continue;
                    double low = 0, high = z[i];
                    for (int step = 0; step < 60; step++)
                    {
                        solid[i] = (low + high) / 2;
                        if (Saturation(i) > 1) low = solid[i]; else high = solid[i];
                    }
                    solid[i] = (low + high) / 2;
                }
            State.Phases.Clear();
            State.Pressure = p;
            State.Temperature = t;
            var k = WilsonK(p, t);
            double fluid = 1 - solid.Sum();
            var fluidFeed = z.Select((zi, j) => Math.Max(zi - solid[j], 0)).ToArray();
            var liquid = FluidLiquid(fluidFeed, p, t, out double beta);
            if (fluid > 1e-12 && beta > 0) AddPhase("Vapour", fluid * beta, liquid.Select((xi, i) => xi * k[i]).ToArray(), k, p, 1);
            if (fluid > 1e-12 && beta < 1) AddPhase("Liquid", fluid * (1 - beta), liquid, k, p, 0);
            foreach (int i in formers.Where(i => solid[i] > 0))
            {
                var x = new double[z.Length];
                x[i] = 1;
                double fusion = State.Feed[i].Properties[12] / (R * 1000) * (1 / State.Feed[i].Properties[10] - 1 / t);
                AddPhase("Solid", solid[i], x, k.Select(ki => ki * Math.Exp(fusion)).ToArray(), p, 0);
            }
            phaseCount = State.Phases.Count;
        }

        /// <summary>
        /// Freezing propensity ln(x / xsat) at pressure (MPa) and temperature (K) of each of the
        /// first count feed components, in feed order; NaN for a component that may not freeze.
        /// </summary>
        public static void tf_freezing_propensity_c(ref double pressure, ref double temperature, ref int count, double[] values, ref int error)
        {
            error = CheckState(pressure, temperature);
            if (error == 0 && (count < 1 || count > State.Feed.Count || values.Length < count)) error = InvalidArgument;
            if (error != 0) return;
            var x = FluidLiquid(State.Weights, pressure, temperature, out _);
            for (int i = 0; i < count; i++)
                values[i] = MayFreeze(i) ? Math.Log(x[i] / SolidSolubility(i, temperature)) : double.NaN;
        }

        /// <summary>
        /// Liquid mole fractions zᵢ/(1 + β(Kᵢ − 1)) of a fluid of amounts fluid (normalised here)
        /// at p and t; for a vapour, zᵢ/Kᵢ, the liquid it would be in equilibrium with.
        /// </summary>
        private static double[] FluidLiquid(double[] fluid, double p, double t, out double beta)
        {
            var z = NormalisedFractions(fluid);
            var k = WilsonK(p, t);
            double b = beta = VapourFraction(z, k);
            return z.Select((zi, i) => zi / (1 + b * (k[i] - 1))).ToArray();
        }
    }
}
