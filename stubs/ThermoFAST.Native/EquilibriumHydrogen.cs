/*
 * Stand-in for the native calculation DLL: the ortho and para fractions of hydrogen at equilibrium
 * from the rotational partition function of a rigid rotor, with levels E_J = k θ J(J + 1),
 * θ = 87.6 K. Para-hydrogen holds the even levels with nuclear-spin weight 1, ortho-hydrogen the odd
 * levels with weight 3, each level weighted 2J + 1.
 */
using System;

namespace ThermoFAST.Dll
{
    public static partial class Subroutine
    {
        /// <summary>
        /// Equilibrium ortho and para mole fractions of hydrogen at temperature t (K).
        /// </summary>
        public static void tf_equilibrium_hydrogen_c(ref double t, ref double orthoFraction, ref double paraFraction, ref int error)
        {
            error = 0;
            if (!(t > 0))
            {
                error = InvalidArgument;
                return;
            }

            const double theta = 87.6;
            double ortho = 0, para = 0;
            for (int j = 0; j < 40; j++)
            {
                double term = (2 * j + 1) * Math.Exp(-theta * j * (j + 1) / t);
                if (j % 2 == 0) para += term;
                else ortho += 3 * term;
            }
            orthoFraction = ortho / (ortho + para);
            paraFraction = para / (ortho + para);
        }
    }
}
