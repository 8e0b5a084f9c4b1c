/*
 * A component the user defines in a custom component set: its constants are given, not read from
 * the engine. The constructor takes the properties the engine needs for a custom feed (molar mass,
 * critical point, acentric factor, triple point, fusion and four solid-solid transitions, and the
 * ideal-gas Cp polynomial); a few more (critical density, boiling and melting points,
 * Lennard-Jones parameters) are optional and are set by engine property index.
 */
using System.Collections.Generic;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// A user-defined component of a <see cref="CustomComponentSet"/>.
    /// </summary>
    public class CustomComponent : Component
    {
        /// <summary>
        /// Engine property indices of the optional properties: 3 critical density, 9 boiling
        /// point, 10 melting point, 15 Lennard-Jones ε/k, 16 Lennard-Jones σ.
        /// </summary>
        public static IEnumerable<int> OptionalPropertyIndices { get; } = new[] { 3, 9, 10, 15, 16 };

        /// <summary>
        /// Builds a custom component from its constants (NaN where unknown); the polynomial holds
        /// up to seven ideal-gas Cp coefficients.
        /// </summary>
        public CustomComponent(CustomComponentSet componentSet, string name, double molarMass,
            double criticalTemperature, double criticalPressure, double acentricFactor,
            double triplePointTemperature, double triplePointPressure, double enthalpyOfFusion,
            double deltaCpOfFusion, double deltaVOfFusion, double temperatureSS1, double enthalpySS1,
            double temperatureSS2, double enthalpySS2, double temperatureSS3, double enthalpySS3,
            double temperatureSS4, double enthalpySS4, double[] polynomialHeatCapacityCoefficients)
            : base(componentSet, name, false)
        {
            MolarMass = molarMass;
            CriticalTemperature = criticalTemperature;
            CriticalPressure = criticalPressure;
            AcentricFactor = acentricFactor;
            TriplePointTemperature = triplePointTemperature;
            TriplePointPressure = triplePointPressure;
            EnthalpyOfFusion = enthalpyOfFusion;
            DeltaCpOfFusion = deltaCpOfFusion;
            DeltaVOfFusion = deltaVOfFusion;
            SetSolidSolidTransitions(
                new[] { temperatureSS1, temperatureSS2, temperatureSS3, temperatureSS4 },
                new[] { enthalpySS1, enthalpySS2, enthalpySS3, enthalpySS4 });
            PolynomialHeatCapacityCoefficients = CloneArray(polynomialHeatCapacityCoefficients);
        }

        /// <summary>
        /// The value of an optional property by engine index (NaN if unset or not optional).
        /// </summary>
        public double GetOptionalProperty(int index)
        {
            switch (index)
            {
                case 3: return CriticalDensity;
                case 9: return BoilingPoint;
                case 10: return MeltingPoint;
                case 15: return LennardJonesEpsilonOnKb;
                case 16: return LennardJonesSigma;
                default: return double.NaN;
            }
        }

        /// <summary>
        /// Sets an optional property by engine index; other indices are ignored.
        /// </summary>
        public void SetOptionalProperty(int index, double value)
        {
            switch (index)
            {
                case 3: CriticalDensity = value; break;
                case 9: BoilingPoint = value; break;
                case 10: MeltingPoint = value; break;
                case 15: LennardJonesEpsilonOnKb = value; break;
                case 16: LennardJonesSigma = value; break;
            }
        }

        /// <summary>
        /// The 17 constants the engine takes for a custom component, in constructor order: molar
        /// mass, Tc, Pc, ω, triple-point T and p, Δh, Δcp and Δv of fusion, then T and Δh of the
        /// four solid-solid transitions.
        /// </summary>
        public double[] DllPropertyArray()
        {
            return new[]
            {
                MolarMass, CriticalTemperature, CriticalPressure, AcentricFactor,
                TriplePointTemperature, TriplePointPressure, EnthalpyOfFusion, DeltaCpOfFusion, DeltaVOfFusion,
                TemperatureSS1, EnthalpySS1, TemperatureSS2, EnthalpySS2,
                TemperatureSS3, EnthalpySS3, TemperatureSS4, EnthalpySS4
            };
        }

        /// <summary>
        /// Builds a component from the 17 constants of <see cref="DllPropertyArray"/>.
        /// </summary>
        internal static CustomComponent FromDllPropertyArray(CustomComponentSet componentSet, string name,
            IReadOnlyList<double> p, double[] polynomialHeatCapacityCoefficients)
        {
            return new CustomComponent(componentSet, name, p[0], p[1], p[2], p[3], p[4], p[5], p[6], p[7], p[8],
                p[9], p[10], p[11], p[12], p[13], p[14], p[15], p[16], polynomialHeatCapacityCoefficients);
        }
    }
}
