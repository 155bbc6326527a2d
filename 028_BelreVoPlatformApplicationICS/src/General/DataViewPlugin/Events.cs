/*
 * A clear event with no members and a delete event whose name is normalized with
 * FormatPathForDataColumn, matching the stripped data view column names.
 */
namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin
{
    using BelreVo.Platform.Application.ICS.General.IcsPluginFramework;

    public class ClearDataEventArgs : ProcessorEventArgs
    {
    }

    public class DeleteDataEventArgs : ProcessorEventArgs
    {
        public string Name { get; private set; }

        public DeleteDataEventArgs(string name)
        {
            Name = DataGridEventArgsHelper.FormatPathForDataColumn(name);
        }
    }
}
