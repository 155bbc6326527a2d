// Interop assembly of the program's native Office progress meter, written from its callers
// (065 BelreVo.Utilities.OfficeProgressMeter.ProgressMeter implements it).
using System.Runtime.InteropServices;

namespace BelreVo.Interop.OfficeProgressMeter
{
    /// <summary>
    /// Outcome of each progress meter call.
    /// </summary>
    public enum PROGRESSMETER_RESULT
    {
        PROGRESSMETER_RESULT_SUCCESS = 0,
        /// <summary>
        /// The call succeeded but the meter is switched off, so nothing is shown.
        /// </summary>
        PROGRESSMETER_RESULT_SUCCESSNODISPLAY = 1,
        /// <summary>
        /// The user canceled the operation.
        /// </summary>
        PROGRESSMETER_RESULT_CANCEL = 2,
        PROGRESSMETER_RESULT_BADRESULT = 3,

        // The names Chronos (063) gives a meter that ended well and one the user cancelled.
        PROGRESSMETER_SUCCESSFUL = PROGRESSMETER_RESULT_SUCCESS,
        PROGRESSMETER_USERCANCELLED = PROGRESSMETER_RESULT_CANCEL,

        // The name 051's silent meter answers every call with.
        PROGRESSMETER_RESULT_S_OK = PROGRESSMETER_RESULT_SUCCESS,

        // The names LEO's meter (043) gives them.
        OK = PROGRESSMETER_RESULT_SUCCESS,
        USER_CANCEL = PROGRESSMETER_RESULT_CANCEL,
        ERROR = PROGRESSMETER_RESULT_BADRESULT,
    }

    /// <summary>
    /// A modal progress window for long operations in Office: Start it, feed it status and a
    /// percentage, poll IsCanceled, and Complete it.
    /// </summary>
    [ComVisible(true), Guid("6F0C2B3E-4D7A-4E51-9C1B-8A2E5F3D7B10"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProgressMeter
    {
        [DispId(1)]
        PROGRESSMETER_RESULT Start(string title, string status, bool indeterminate, int hwnd, bool cancelable = false);

        [DispId(2)]
        PROGRESSMETER_RESULT Update(string status, byte value);

        [DispId(3)]
        PROGRESSMETER_RESULT UpdateStatus(string status);

        [DispId(4)]
        PROGRESSMETER_RESULT UpdateProgress(byte value);

        [DispId(5)]
        bool IsCanceled();

        [DispId(6)]
        PROGRESSMETER_RESULT Warn(string warning);

        [DispId(7)]
        PROGRESSMETER_RESULT Complete(bool force = false);
    }
}
