/*
 * Reports an unexpected error inside the library, with its detail.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// Library Error
    /// </summary>
    public class LibraryError : Error
    {
        public LibraryError(string detail)
            : base("An internal error occurred.\n\n" + detail, "Library Error")
        {
        }
    }
}
