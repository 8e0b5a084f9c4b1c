/*
 * Reports a failed user-data deletion as an error giving the path, exception details and recovery
 * steps.
 */
using System;

namespace ThermoFAST.Message
{
    /// <summary>
    /// User Data Deletion Error
    /// </summary>
    public class UserDataDeletionError : Error
    {
        /// <summary>
        /// HResult prints as eight uppercase hex digits, e.g. -2147024864 becomes 80070020.
        /// </summary>
        public UserDataDeletionError(string path, Exception error)
            : base(string.Format(
                "Unable to delete user data at:\n{0}\n\n{1} (0x{2:X8}): {3}\n\n",
                path, error.GetType().Name, error.HResult, error.Message) +
                     "Other user data may already have been deleted. Close applications using this path, check its access permissions, and retry.",
                "User Data Deletion Error")
        {
        }
    }
}
