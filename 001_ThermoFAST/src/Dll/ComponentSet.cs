/*
 * The component sets the calculation DLL provides itself, as opposed to the custom and
 * pseudocomponent sets the user defines.
 */
namespace ThermoFAST.Dll
{
    /// <summary>
    /// A component set of the calculation DLL, known by name.
    /// </summary>
    public sealed class ComponentSet
    {
        /// <summary>
        /// Every built-in pure component of the DLL.
        /// </summary>
        public static ComponentSet AllPureComponents { get; } = new ComponentSet("All Pure Components");

        /// <summary>
        /// The name under which the program lists the set.
        /// </summary>
        public string Name { get; }

        private ComponentSet(string name)
        {
            Name = name;
        }

        public override string ToString() => Name;
    }
}
