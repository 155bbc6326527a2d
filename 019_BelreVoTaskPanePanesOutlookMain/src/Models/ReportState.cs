using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Extends the generic dictionary to define the structure of states for specific entity's report page
    /// </summary>
    public class ReportState : Dictionary<string, object>
    {
        /// <summary>
        /// An overloaded constructor that initializes ReportState with given dictionary
        /// </summary>
        /// <param name="states">A dictionary with state parameters</param>
        public ReportState(Dictionary<string, object> states) : base(states)
        {
        }
    }
}
