/*
 * Warns that the quoted custom component-set folder was unreadable and existing sets were
 * retained, appending the caller's reason after a blank line.
 */
namespace ThermoFAST.Message
{
    /// <summary>
    /// 读取组元集文件夹时发生错误
    /// </summary>
    public class ComponentSetDirectoryReadError : Warning
    {
        public ComponentSetDirectoryReadError(string directory, string reason)
            : base("The custom component set folder \"" + directory + "\" could not be read. Existing component sets have been retained.\n\n" + reason, "Unable to Read Component Sets")
        {
        }
    }
}
