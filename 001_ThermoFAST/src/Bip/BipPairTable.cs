/*
 * The binary interaction parameters a component set stores for pairs of its components (the
 * VLE and SFE kij of a custom set), keyed by the pair in the order they were added.
 */
using System.Collections.Generic;
using ThermoFAST.PureFluid;

namespace ThermoFAST.Bip
{
    /// <summary>
    /// Interaction coefficients by component pair.
    /// </summary>
    public class BipPairTable
    {
        private readonly Dictionary<(Component, Component), BipCoefficients> items =
            new Dictionary<(Component, Component), BipCoefficients>();

        /// <summary>
        /// The stored pairs and their coefficients.
        /// </summary>
        public IReadOnlyDictionary<(Component, Component), BipCoefficients> Items => items;

        /// <summary>
        /// Stores the coefficients of a pair, replacing those stored for it in either order.
        /// </summary>
        public void Add(Component first, Component second, BipCoefficients coefficients)
        {
            items.Remove((second, first));
            items[(first, second)] = coefficients;
        }

        /// <summary>
        /// The coefficients of a pair in either order, or null if none are stored.
        /// </summary>
        public BipCoefficients Get(Component first, Component second)
        {
            return items.TryGetValue((first, second), out var coefficients) || items.TryGetValue((second, first), out coefficients)
                ? coefficients
                : null;
        }

        /// <summary>
        /// Removes every pair.
        /// </summary>
        public void Clear() => items.Clear();
    }
}
