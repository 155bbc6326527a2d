/*
 * Stages data per format, saves it to the clipboard, or clears it.
 */
namespace BelreVo.Platform.Browser
{
    public interface ClipboardData
    {
        void SetData(string format, object data);
        void SaveToClipboard();
        void ResetData();
    }
}
