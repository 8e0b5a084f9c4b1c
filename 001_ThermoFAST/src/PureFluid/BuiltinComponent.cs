/*
 * A pure component from the calculation DLL's own table. The list is read from the DLL once, on
 * first use: names, formula, CAS number, synonyms and the hydrate-former flag from the table, and
 * the constants through Component.SetAttributes, with each component loaded alone as the feed.
 * Loading therefore replaces the DLL's feed and leaves it empty.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ThermoFAST.Dll;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// A built-in component of the calculation DLL.
    /// </summary>
    public class BuiltinComponent : Component
    {
        private static volatile IReadOnlyList<BuiltinComponent> items;

        /// <summary>
        /// Every built-in component, in the order of the DLL's ids. The DllOperation scope also
        /// guards the first load, so two threads never load it twice.
        /// </summary>
        public static IReadOnlyList<BuiltinComponent> Items
        {
            get
            {
                if (items == null)
                    using (DllOperation.Enter())
                        items ??= Load();
                return items;
            }
        }

        /// <summary>
        /// The DLL's id of the component, which loads it into a feed.
        /// </summary>
        public int Id { get; }

        /// <summary>Water is the DLL's component "Water".</summary>
        public override bool IsWater => Name == "Water";

        /// <summary>Normal and equilibrium hydrogen are ortho/para mixtures.</summary>
        public override bool IsMixedSpinHydrogen => Name == "Hydrogen" || Name == "Equilibrium Hydrogen";

        private BuiltinComponent(int id, string name, bool isHydrateFormer)
            : base(null, name, isHydrateFormer)
        {
            Id = id;
        }

        /// <summary>
        /// The component of this name, or null.
        /// </summary>
        public static BuiltinComponent FromName(string name) =>
            Items.FirstOrDefault(component => component.Name == name);

        /// <summary>
        /// The components whose name or one of whose synonyms is text, ignoring case; null if none.
        /// </summary>
        public static IReadOnlyList<BuiltinComponent> FromSynonym(string text)
        {
            var found = Items.Where(component => component.Synonyms.Prepend(component.Name)
                .Any(synonym => string.Equals(synonym, text, StringComparison.OrdinalIgnoreCase))).ToList();
            return found.Count == 0 ? null : found;
        }

        private static IReadOnlyList<BuiltinComponent> Load()
        {
            var messages = new Queue<Message.Message>();
            var components = new List<BuiltinComponent>();
            int count = Wrapper.GetBuiltinComponentCount();
            for (int id = 1; id <= count; id++)
            {
                var component = new BuiltinComponent(id, Wrapper.GetBuiltinComponentString(id, 1), Wrapper.GetBuiltinComponentFlag(id, 1))
                {
                    ChemicalFormula = Wrapper.GetBuiltinComponentString(id, 2),
                    CasRegistryNumber = Wrapper.GetBuiltinComponentString(id, 3),
                    Synonyms = Wrapper.GetBuiltinComponentString(id, 4).Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries)
                };
                if (!Wrapper.ResetUserFeed(messages) ||
                    !Wrapper.SetFeedBuiltinComponents(1, new[] { id }, new[] { false }, messages))
                    throw new InvalidOperationException(messages.Dequeue().Body);
                component.SetAttributes(1);
                components.Add(component);
            }
            Wrapper.ResetUserFeed(messages);
            return components;
        }
    }
}
