/*
 * Choices for a download: cancel, open or save, numbered zero to two.
 */
namespace BelreVo.Platform.Browser
{
    public enum DownloadAction
    {
        CANCEL = 0,
        OPEN = 1,
        SAVE = 2
    }
}
