/*
 * The basis of a property or a concentration, molar or mass, with the number the calculation
 * engine knows it by.
 */
using System.Collections.Generic;

namespace ThermoFAST.Physical
{
    /// <summary>
    /// A molar or mass basis. Each basis exists once, so bases are compared by reference.
    /// </summary>
    public class UnitBasis
    {
        /// <summary>Per mole; the engine's basis 1.</summary>
        public static readonly UnitBasis Molar = new(1, "Molar");

        /// <summary>Per kilogram; the engine's basis 2.</summary>
        public static readonly UnitBasis Mass = new(2, "Mass");

        /// <summary>The choices of a basis combo box.</summary>
        public static IEnumerable<UnitBasis> Items { get; } = new[] { Molar, Mass };

        /// <summary>The number the calculation engine takes for this basis.</summary>
        public int Id { get; }

        public string Name { get; }

        private UnitBasis(int id, string name)
        {
            Id = id;
            Name = name;
        }

        public override string ToString() => Name;
    }
}
