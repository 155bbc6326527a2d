/*
 * Extends the chart-target options with the command, object, action and refresh settings that an
 * ActiveGraph command is run with.
 */
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.Shims.Models
{
    public class ActiveGraphCommandOptions : ChartTargetOptions
    {
        public string? Command { get; set; }
        public string? ObjectName { get; set; }
        public int ActionFlag { get; set; }
        public string? Action { get; set; }
        public string? ActionArgument { get; set; }
        public bool Refresh { get; set; }
    }
}
