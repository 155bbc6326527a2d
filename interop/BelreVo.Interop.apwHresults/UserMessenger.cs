// The program's message interface (apwHresults), written from its callers; the messages are shown
// by BelreVo.Utilities.Atlas.UserMessenger, which implements IUserMessenger.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.apwHresults
{
    [Guid("9D3F1B74-6A28-4E5C-B0F7-2C8E4A1D6B53")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IUserMessenger
    {
        void ReportMessage(int messageTextIndex, string messageSource, int messageSeverityLevel, int messageTitleIndex);

        void ReportError(int messageTextIndex, string messageSource, int messageSeverityLevel,
            int messageTitleIndex, int errorNumber, string errorDescription,
            string errorInterfaceIID, string errorHelpFile, int errorHelpContext,
            int errorLastDllError);
    }
}
