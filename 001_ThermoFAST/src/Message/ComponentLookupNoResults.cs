/*
 * Tells that a component, electrolyte or ion search found nothing.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// No Results
    /// </summary>
    public class ComponentLookupNoResults : Message
    {
        public ComponentLookupNoResults()
            : base("No items match the search.", "No Results")
        {
        }
    }
}
