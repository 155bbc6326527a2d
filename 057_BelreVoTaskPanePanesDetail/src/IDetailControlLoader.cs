using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// Loader for detail controls
    /// </summary>
    public interface IDetailControlLoader
    {
        /// <summary>
        /// Gets a value indicating whether this detail control should be loaded.
        /// </summary>
        bool ShouldLoad(ContextManagerBase contextManager);

        /// <summary>
        /// Creates the detail control
        /// </summary>
        /// <returns></returns>
        RegionManagerControlBase CreateDetailControl();
    }
}
