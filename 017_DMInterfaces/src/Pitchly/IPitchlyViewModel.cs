/*
 * Exposes browser, error and placeholder commands, panel flags and export events to a bound view,
 * and inherits INotifyPropertyChanged so bindings can track its properties; a placeholder shape is
 * set or cleared through two methods.
 */
using DMInterfaces.Pitchly.Models;
using DMInterfaces.Pitchbook;
using System;
using System.ComponentModel;
using System.Windows.Input;

namespace DMInterfaces.Pitchly
{
    public interface IPitchlyViewModel : INotifyPropertyChanged
    {
        ICommand ConfigureBrowserCommand { get; }

        ICommand ShowErrorCommand { get; }

        ICommand SelectPlaceholderCommand { get; }

        bool AutoExpandCollapsePanel { get; set; }

        bool IsExportScreenVisible { get; }

        event EventHandler PlaceholderSelecting;

        event EventHandler Exporting;

        /// <summary>
        /// The ExportedEventArgs it carries say whether the export succeeded.
        /// </summary>
        event EventHandler<ExportedEventArgs> Exported;

        void SetPlaceholder(IPowerPointShapeInfo placeholder);

        void ClearPlaceholder();
    }
}
