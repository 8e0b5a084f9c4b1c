/*
 * Reports the files an imported case folder lacks.
 */
using System.Collections.Generic;

namespace ThermoFAST.Message
{
    /// <summary>
    /// Case Files Missing
    /// </summary>
    public class CopCaseFilesMissing : Error
    {
        public CopCaseFilesMissing(IEnumerable<string> files)
            : base("The case folder lacks these files:\n" + string.Join("\n", files), "Case Files Missing")
        {
        }
    }
}
