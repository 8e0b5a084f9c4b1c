/*
 * Reports a failed refresh of remaining user data, with the path, exception details and a notice
 * that the mixture was reset.
 */
using System;

namespace ThermoFAST.Message
{
    /// <summary>
    /// 用户数据刷新失败
    /// </summary>
    public class UserDataRefreshError : Error
    {
        /// <summary>
        /// Uses the deletion error's layout: exception type name, hex HResult, then exception
        /// message.
        /// </summary>
        public UserDataRefreshError(string path, Exception error)
            : base(string.Format(
                "Unable to refresh the remaining user data at:\n{0}\n\n{1} (0x{2:X8}): {3}\n\n",
                path, error.GetType().Name, error.HResult, error.Message) +
                     "The current mixture has been reset. Close applications using this path, check its access permissions, and retry.",
                "User Data Refresh Error")
        {
        }
    }
}
