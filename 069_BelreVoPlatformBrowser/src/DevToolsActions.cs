/*
 * Developer commands: open the inspector, view page source, and force garbage collection.
 */
namespace BelreVo.Platform.Browser
{
    public interface DevToolsActions
    {
        void LaunchInspector();
        void ViewSource();
        void ForceGarbageCollection();
    }
}
