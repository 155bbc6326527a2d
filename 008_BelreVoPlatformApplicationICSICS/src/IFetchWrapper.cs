/*
 * Hands a fetcher the WPF Dispatcher for the UI thread.
 */
using System.Windows.Threading;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher {
    public interface IFetchWrapper {
        void SetUIDispatcher(Dispatcher uiDispatcher);
    }
}
