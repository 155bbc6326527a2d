// Stand-in for the maker's data downloading service (SSLib): given a saved, closed workbook, the
// service fills it (or the data files it names) with data on the maker's servers and answers the
// file, or the files, to open. Those servers can't be reached from here: the stand-in downloads
// nothing and answers none (null), so the caller opens the workbook again as it was.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.SSLib
{
    /// <summary>What a download refreshes.</summary>
    public enum RefreshType
    {
        RefreshAll = 0,
    }

    [Guid("3C605439-6AF7-400C-B843-5965D2A7E505")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDataDownloadingService
    {
        object DataDownload(string workbookFullName, object dataFiles, object options, RefreshType refreshType);
    }

    [Guid("B35F8DFC-2AD0-48A7-BAE4-E8AD71587C41")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class DataDownloadingServiceClass : IDataDownloadingService
    {
        public object DataDownload(string workbookFullName, object dataFiles, object options, RefreshType refreshType)
        {
            return null;
        }
    }
}
