using BelreVo.Platform.ApplicationInterface.Scripting;
using BelreVo.Platform.ApplicationInterface;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.ScriptBuilderApplication
{
    /// <summary>
    /// The members of ScriptBuilderApplication that its callers use through the service; ScriptBuilderApplication implements it.
    /// </summary>
    public interface IScriptBuilderApplication
    {
        Task DownloadToPdfAsScriptBuilderActionAsync(ScriptResultCallback callback, string ticker, string outputfile);
        void LoadScriptBuilderState(IApplicationStateEnumerable applicationState);
        void SaveScriptBuilderState(IApplicationStateEnumerable applicationState);
    }
}
