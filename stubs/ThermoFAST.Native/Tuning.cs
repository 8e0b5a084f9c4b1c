/*
 * Stand-in for the native calculation DLL: what the binary interaction parameters of the fluid
 * model do to the phase calculations. The stand-in has no equation of state, so kᵢⱼ enters the
 * K-values through a regular-solution correction drawn from the van der Waals cross term
 * aᵢⱼ = √(aᵢaⱼ)(1 − kᵢⱼ): ln γᵢ = Σⱼ Aᵢⱼ zⱼ², Aᵢⱼ = 6.75 kᵢⱼ √(Tcᵢ Tcⱼ)/T. kᵢⱼ comes from the
 * vector of the fluid model set for the feed: for a Helmholtz model (ids below 20) 1 − βT γT from
 * the reducing parameters (vector 10); otherwise C0 + C1 T from the CPA vector 3, the QCC k vector
 * 4, or for a cubic model the vector the cubic BIP type model selects: 1 the VLE vector, 2 the SFE
 * vector, automatic the SFE vector when the feed allows solids and the VLE vector otherwise.
 */
using System;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>
        /// ln γᵢ of each feed component at t (K) over the feed composition, from the kᵢⱼ of the
        /// fluid model set for the feed; zero where no vector is set.
        /// </summary>
        private static double[] BipCorrection(double t)
        {
            int n = State.Feed.Count;
            var correction = new double[n];
            bool sfe = Models[6] == 2 || (Models[6] == 0 && State.Feed.Exists(c => c.SolidsAllowed));
            bool helmholtz = Models[0] < 20;
            int id = helmholtz ? 10 : Models[0] >= 30 ? 3 : Models[0] == 22 ? 4 : sfe ? 2 : 1;
            if (State.Weights == null || !State.BinaryVectors.TryGetValue(id, out var vector)) return correction;
            for (int i = 0; i < n; i++)
                for (int j = i + 1; j < n; j++)
                {
                    int pair = i * n - i * (i + 1) / 2 + j - i - 1;
                    if (4 * pair + 1 >= vector.Length) continue;
                    double kij = helmholtz ? 1 - vector[4 * pair] * vector[4 * pair + 1] : vector[4 * pair] + vector[4 * pair + 1] * t;
                    double a = 6.75 * kij * Math.Sqrt(State.Feed[i].Tc * State.Feed[j].Tc) / t;
                    correction[i] += a * State.Weights[j] * State.Weights[j];
                    correction[j] += a * State.Weights[i] * State.Weights[i];
                }
            return correction;
        }
    }
}
