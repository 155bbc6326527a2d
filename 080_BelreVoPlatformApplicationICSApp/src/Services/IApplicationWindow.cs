using System.Windows;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The window the application shows in: the component's window, the COI edit window, or none on a refresh.
    /// </summary>
    public interface IApplicationWindow
    {
        IntPtr Handle { get; }
        double Width { get; set; }
        double Height { get; set; }
        string Title { get; set; }
        event EventHandler Activated;
        event EventHandler Deactivated;
        void ReparentWindow(Window window);
        bool ToolbarVisible { get; set; }
    }
}
