// The program's settings client interface (AtlasSettings), written from its callers;
// BelreVo.Utilities.Atlas.Settings.SettingsClient implements it.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.AtlasSettings
{
    [Guid("4A6E2D81-B93C-4F57-8D1A-0C5E7B3F9A26")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ISettingsClient
    {
        string GetValue(string path, string name);
        void SetValue(string path, string name, string value);
        void RestoreSingleDefault(string path, string name);
        void RestoreDefaults(string path);
    }
}

namespace BelreVo.Interop.AtlasSettings
{
    /// <summary>
    /// Completion logging: an operation is started under a name and ended by the id it was given.
    /// BelreVo.Utilities.Atlas.Settings.CompletionLogging.CompletionLogger implements it.
    /// </summary>
    [Guid("D27B5F90-6C3E-4A18-9B4D-E1A08F6C2B73")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ICompletionLogging
    {
        string Start(string operationName, string parameters);
        void End(string operationId, string serializedEndArgs = null);
    }
}
