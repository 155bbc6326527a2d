using System.Windows;

namespace BrataRex
{
    /// <summary>
    /// The spacing of the program's form windows, which their root containers take as margin
    /// (DMPresLinkPPT's EditSource: Margin="{x:Static BrataRex:DockableFormWindow.PaddingStack}").
    /// </summary>
    public static class DockableFormWindow
    {
        /// <summary>
        /// The root container's margin: the 5 units the windows' own stack panels keep.
        /// </summary>
        public static readonly Thickness PaddingStack = new Thickness(5);
    }
}
