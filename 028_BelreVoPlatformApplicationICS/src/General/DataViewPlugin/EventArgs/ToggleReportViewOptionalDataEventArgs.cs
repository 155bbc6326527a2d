/*
 * Event argument naming one item to toggle; unlike the other data view events, the name is stored
 * as given, not passed through FormatPathForDataColumn.
 */
namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin.EventArgs
{
    public class ToggleReportViewOptionalDataEventArgs : DataViewModelEventArgs
    {
        public string ToToggle { get; private set; }

        public ToggleReportViewOptionalDataEventArgs(string toToggle)
        {
            ToToggle = toToggle;
        }
    }
}
