/*
 * One optional report data entry: its actual name, a ReportViewTitle for display, an id and an
 * IsActive flag, which is the one property with a public setter. The names are stored as given,
 * not stripped. The Contract.Requires checks run only when code contract checking is enabled.
 */
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin
{
    public class OptionalReportDataInfo
    {
        public ReportViewTitle DisplayName { get; private set; }
        public string ActualName { get; private set; }
        public string DataId { get; private set; }
        public bool IsActive { get; set; }

        public OptionalReportDataInfo(string actualName, ReportViewTitle displayName, string dataId, bool isActive)
        {
            Contract.Requires(actualName != null);
            Contract.Requires(displayName != null);
            Contract.Requires(dataId != null);

            ActualName = actualName;
            DisplayName = displayName;
            IsActive = isActive;
            DataId = dataId;
        }
    }
}
