using System.Collections.Generic;

namespace ThermoFAST.PureFluid
{
    /// <summary>
    /// Interface representing adding an item to a component set.
    /// </summary>
    /// <typeparam name="T">The type of the component to be added.</typeparam>
    public interface IAddComponent<in T> where T : Component
    {
        /// <summary>
        /// Adds an item to the component set.
        /// </summary>
        /// <param name="item">The component to be added.</param>
        void Add(T item);
    }

    /// <summary>
    /// Represents a set of components that belong to a specific component type.
    /// </summary>
    /// <typeparam name="T">The type of component stored in the set.</typeparam>
    public interface IComponentSet<out T> where T : Component
    {
        /// <summary>
        /// Index of the fluid model (type) available for the component.
        /// </summary>
        int TypeIndex { get; set; }

        /// <summary>
        /// Name of the fluid model provided by the component.
        /// </summary>
        string Name { get; set; }

        /// <summary>
        /// Name of the <see cref="IComponentSet{T}"/>.
        /// </summary>
        /// <example>
        /// If <see cref="CubicSet"/> returns Cubic.
        /// </example>
        string DisplayName { get; }

        /// <summary>
        /// Attribute name suffix of the <see cref="IComponentSet{T}"/>.
        /// </summary>
        /// <example>
        /// If <see cref="CubicSet"/> returns _1, _2, _3...
        /// </example>
        string TypeIndexSuffix { get; }

        /// <summary>
        /// Gets the collection of components in the set.
        /// </summary>
        IReadOnlyList<T> Items { get; }

        /// <summary>
        /// Creates an instance of the component using its name.
        /// </summary>
        /// <param name="name">The name of the component.</param>
        /// <returns>Instance of the specified component.</returns>
        Component FromName(string name);
    }
}
