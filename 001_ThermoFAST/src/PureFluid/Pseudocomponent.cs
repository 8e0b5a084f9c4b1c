/*
 * A pseudocomponent: a lumped petroleum fraction described by its mole fraction in the plus
 * fraction, molar mass, specific gravity and carbon number, with the critical, boiling, melting
 * and fusion properties estimated for it and its paraffin / isoparaffin / naphthene / aromatic
 * (PINA) split. Its type says whether it may form a solid, and through which solid model.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// One pseudocomponent of a <see cref="PseudocomponentSet"/>.
    /// </summary>
    public class Pseudocomponent : Component
    {
        /// <summary>Normal, or Solid for one that may form a solid.</summary>
        public PseudocomponentType Type { get; }

        /// <summary>Mole fraction in the set's fluid.</summary>
        public double MoleFraction { get; }

        /// <summary>Specific gravity (60 °F / 60 °F).</summary>
        public double SpecificGravity { get; }

        /// <summary>Single carbon number.</summary>
        public double SingleCarbonNumber { get; }

        /// <summary>Name of the solid formation model (a <see cref="SolidFormationType"/>).</summary>
        public string SolidFormationName { get; }

        /// <summary>Paraffin mole fraction of the PINA split.</summary>
        public double ParaffinMoleFraction { get; }

        /// <summary>Isoparaffin mole fraction of the PINA split.</summary>
        public double IsoParaffinMoleFraction { get; }

        /// <summary>Naphthene mole fraction of the PINA split.</summary>
        public double NaphtheneMoleFraction { get; }

        /// <summary>Aromatic mole fraction of the PINA split.</summary>
        public double AromaticMoleFraction { get; }

        public override string ComponentType => Type.Name;

        /// <summary>
        /// Builds a pseudocomponent from its inputs and estimated properties (NaN where unknown).
        /// </summary>
        public Pseudocomponent(PseudocomponentSet componentSet, string name, PseudocomponentType type,
            double moleFraction, double molarMass, double specificGravity, double singleCarbonNumber,
            double criticalTemperature, double criticalPressure, double acentricFactor, double criticalDensity,
            double boilingPoint, double meltingPoint, double enthalpyOfFusion, double deltaCpOfFusion,
            double deltaVOfFusion, string solidFormationName, double paraffinMoleFraction,
            double isoParaffinMoleFraction, double naphtheneMoleFraction, double aromaticMoleFraction)
            : base(componentSet, name, false)
        {
            Type = type;
            MoleFraction = moleFraction;
            MolarMass = molarMass;
            SpecificGravity = specificGravity;
            SingleCarbonNumber = singleCarbonNumber;
            CriticalTemperature = criticalTemperature;
            CriticalPressure = criticalPressure;
            AcentricFactor = acentricFactor;
            CriticalDensity = criticalDensity;
            BoilingPoint = boilingPoint;
            MeltingPoint = meltingPoint;
            EnthalpyOfFusion = enthalpyOfFusion;
            DeltaCpOfFusion = deltaCpOfFusion;
            DeltaVOfFusion = deltaVOfFusion;
            SolidFormationName = solidFormationName;
            ParaffinMoleFraction = paraffinMoleFraction;
            IsoParaffinMoleFraction = isoParaffinMoleFraction;
            NaphtheneMoleFraction = naphtheneMoleFraction;
            AromaticMoleFraction = aromaticMoleFraction;
        }

        /// <summary>
        /// The 21 values the engine takes for a pseudocomponent with feed fraction x: x, molar
        /// mass, specific gravity, carbon number, Tc, Pc, ω, critical density, boiling and melting
        /// points, Δh, Δcp and Δv of fusion, the P, I, N and A fractions, then the ideal-gas Cp
        /// coefficients a, b, c, d (J/(mol K), T in K) of the Kesler-Lee (1976) correlation.
        /// </summary>
        public double[] DllPropertyArray(double x)
        {
            // Kesler-Lee gives Cp in Btu/(lb °F) as A0 + A1 T + A2 T² with T in °R, from the
            // Watson characterisation factor Kw = Tb(°R)^(1/3) / SG.
            double watson = Math.Pow(1.8 * BoilingPoint, 1.0 / 3.0) / SpecificGravity;
            double correction = Math.Pow((12.8 - watson) * (10.0 - watson) / (10.0 * AcentricFactor), 2);
            double a0 = -0.33886 + 0.02827 * watson - 0.26105 * correction + 0.59332 * AcentricFactor * correction;
            double a1 = (-(0.9291 - 1.1543 * watson + 0.0368 * watson * watson) + correction * (4.56 - 9.48 * AcentricFactor)) * 1e-4;
            double a2 = (-1.6658 + correction * (0.536 - 0.6828 * AcentricFactor)) * 1e-7;
            double toMolar = 4.1868 * MolarMass;
            return new[]
            {
                x, MolarMass, SpecificGravity, SingleCarbonNumber, CriticalTemperature, CriticalPressure,
                AcentricFactor, CriticalDensity, BoilingPoint, MeltingPoint, EnthalpyOfFusion, DeltaCpOfFusion,
                DeltaVOfFusion, ParaffinMoleFraction, IsoParaffinMoleFraction, NaphtheneMoleFraction,
                AromaticMoleFraction, toMolar * a0, toMolar * a1 * 1.8, toMolar * a2 * 1.8 * 1.8, 0
            };
        }
    }

    /// <summary>
    /// The kind of a pseudocomponent: Normal, or Solid (one that may form a solid).
    /// </summary>
    public class PseudocomponentType
    {
        /// <summary>A pseudocomponent that stays fluid.</summary>
        public static PseudocomponentType Normal { get; } = new PseudocomponentType("Normal");

        /// <summary>A pseudocomponent that may form a solid.</summary>
        public static PseudocomponentType Solid { get; } = new PseudocomponentType("Solid");

        /// <summary>Every type.</summary>
        public static IReadOnlyList<PseudocomponentType> Items { get; } = new[] { Normal, Solid };

        /// <summary>The names of every type, for the type columns.</summary>
        public static IEnumerable<string> ItemNames => Items.Select(item => item.Name);

        /// <summary>The type's name.</summary>
        public string Name { get; }

        private PseudocomponentType(string name)
        {
            Name = name;
        }

        /// <summary>
        /// The type of this name, ignoring case, or null.
        /// </summary>
        public static PseudocomponentType FromName(string name)
        {
            return Items.FirstOrDefault(item => string.Equals(item.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public override string ToString() => Name;
    }

    /// <summary>
    /// The model by which a solid pseudocomponent forms its solid.
    /// </summary>
    public class SolidFormationType
    {
        /// <summary>Won (1986), the default.</summary>
        public static SolidFormationType Won { get; } = new SolidFormationType("Won (1986)");

        /// <summary>Every model.</summary>
        public static IReadOnlyList<SolidFormationType> Items { get; } = new[]
        {
            Won,
            new SolidFormationType("Won (1986), Modified"),
            new SolidFormationType("Non-n-Paraffin (Silva 2022)"),
            new SolidFormationType("PIN (Silva et al. 2020)"),
            new SolidFormationType("n-Alkane with PIN (Silva et al. 2020)")
        };

        /// <summary>The names of every model, for the solid formation columns.</summary>
        public static IEnumerable<string> ItemNames => Items.Select(item => item.Name);

        /// <summary>The model's name.</summary>
        public string Name { get; }

        private SolidFormationType(string name)
        {
            Name = name;
        }

        public override string ToString() => Name;
    }
}
