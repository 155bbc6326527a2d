/*
 * Window states; Normal is 0 and the default, UknownValue is 3.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// Window.WindowState.
    /// </summary>
    public enum WindowState
    {
        Normal,
        Minimized,
        Maximized,
        UknownValue
    }
}
