/*
 * The engine's own components as one read-only component set, "All Pure Components": every
 * built-in component of the calculation DLL's table, in the DLL's order.
 */
using System.Collections.Generic;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// The read-only set of the engine's built-in components.
    /// </summary>
    public class BuiltinComponentSet : IComponentSet<BuiltinComponent>
    {
        /// <summary>
        /// The set of every built-in component (Dll.ComponentSet.AllPureComponents).
        /// </summary>
        public static BuiltinComponentSet AllPureComponents { get; } = new BuiltinComponentSet(Dll.ComponentSet.AllPureComponents.Name, BuiltinComponent.Items);

        public int TypeIndex { get; set; }

        public string Name { get; set; }

        public string DisplayName => Name;

        public string TypeIndexSuffix => "";

        public IReadOnlyList<BuiltinComponent> Items { get; }

        private BuiltinComponentSet(string name, IReadOnlyList<BuiltinComponent> items)
        {
            Name = name;
            Items = items;
            foreach (var item in items)
                item.ComponentSet = this;
        }

        /// <summary>
        /// The built-in component of this name, or null.
        /// </summary>
        public Component FromName(string name) => BuiltinComponent.FromName(name);

        public override string ToString() => Name;
    }
}
