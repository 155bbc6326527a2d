using System;
using System.ComponentModel;
using System.Windows;

namespace BelreVo.SDM.WPF.Model.Interface
{
    /// <summary>
    /// The main window as the view models see it: its state and position, closing it, and its
    /// state and closing events (see <see cref="WindowStateParameter"/>).
    /// </summary>
    public interface IWindowAbstraction
    {
        WindowState WindowState { get; set; }

        double Left { get; set; }

        double Top { get; set; }

        double Width { get; set; }

        double Height { get; set; }

        void ToggleWindowState();

        void Close();

        event EventHandler StateChanged;

        event CancelEventHandler Closing;
    }
}
