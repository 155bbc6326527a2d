using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// The interface for a tab for the Chart Options Dialog main tab control.
    /// </summary>
    public interface ITabViewModel : IEditableObject
    {
        /// <summary>
        /// Gets the name of the tab.
        /// </summary>
        string Name { get; }
    }
}
