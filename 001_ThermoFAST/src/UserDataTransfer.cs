/*
 * What happens to the existing user data when the user data folder moves; the member names are
 * written to and read back from the folder settings file.
 */
namespace ThermoFAST
{
    /// <summary>
    /// The transfer of user data to a new folder.
    /// </summary>
    public enum UserDataTransfer
    {
        /// <summary>Leave the data where it is.</summary>
        None,
        /// <summary>Copy the data to the new folder.</summary>
        Copy,
        /// <summary>Move the data to the new folder.</summary>
        Move
    }
}
