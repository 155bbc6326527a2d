// Stand-in for the WPF Shell integration library (Microsoft.Windows.Shell), which no registry
// serves. Its only caller keeps a field of this type to hold the reference; the window chrome
// itself is drawn by WPF.
namespace Microsoft.Windows.Shell
{
    public class WindowChrome : System.Windows.Freezable
    {
        protected override System.Windows.Freezable CreateInstanceCore()
        {
            return new WindowChrome();
        }
    }
}
