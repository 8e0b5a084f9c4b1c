/*
 * What the lookup windows search by: the component, electrolyte and ion lookups each offer a
 * name search and one or two others, chosen with their radio buttons.
 */
namespace ThermoFAST.WpfViews
{
    /// <summary>
    /// What ComponentLookupWindow searches by.
    /// </summary>
    public enum ComponentLookupMode
    {
        /// <summary>Name or synonym, merged with formula and CAS matches.</summary>
        Name,
        /// <summary>CAS registry number.</summary>
        Cas,
        /// <summary>Chemical formula.</summary>
        Formula
    }

    /// <summary>
    /// What ElectrolyteLookupWindow searches by.
    /// </summary>
    public enum ElectrolyteLookupMode
    {
        /// <summary>Name or synonym.</summary>
        Name,
        /// <summary>Chemical formula.</summary>
        Formula,
        /// <summary>CAS registry number.</summary>
        Cas
    }

    /// <summary>
    /// What IonLookupWindow searches by.
    /// </summary>
    public enum IonLookupMode
    {
        /// <summary>Ion name.</summary>
        Name,
        /// <summary>Chemical formula.</summary>
        Formula
    }
}
