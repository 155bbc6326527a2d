/*
 * Contract for running backend apps: a code check, the ICS Service app, and an online test.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper {
    public interface IRunAppWrapper {
        bool HasCAccessCode(string code);

        object RunIcsService(ref object[] argsArray);

        bool IsOnline();
    }
}
