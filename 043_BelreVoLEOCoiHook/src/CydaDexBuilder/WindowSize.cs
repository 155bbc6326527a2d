/*
 * Holds a window's width, height and maximized state.
 */
namespace BelreVo.LEO.CoiHook.CydaDexBuilder
{
    internal class WindowSize
    {
        public double Width { get; set; }
        public double Height { get; set; }
        public bool Maximized { get; set; }
    }
}
