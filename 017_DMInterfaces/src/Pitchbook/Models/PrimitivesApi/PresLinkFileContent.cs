using System.Linq;

namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// Plain settable data holder; every member may be null or default until a producer fills it.
    /// </summary>
    public class PresLinkFileContent
    {
        /// <summary>
        /// The bytes array of the linked image.
        /// </summary>
        public byte[] Bytes { get; set; }

        /// <summary>
        /// Gets or sets whether the locate file was successfully located.
        /// 0 = PL_LOCATE_FILE_OK
        /// Negative numbers are unsuccessful.
        /// </summary>
        public int LocateResult { get; set; }

        /// <summary>
        /// Gets or sets folder path of the excel file.
        /// </summary>
        public string FolderPath { get; set; }

        /// <summary>
        /// Gets or sets file name of the excel file.
        /// </summary>
        public string FileName { get; set; }

        /// <summary>
        /// Gets or set the worksheet and table name for the given file.
        /// </summary>
        public string SheetSlideName { get; set; }

        /// <summary>
        /// Landmark is an internal ID used by Pitchbook smart image functionality to get the image from file.
        /// </summary>
        public string Landmark { get; set; }

        /// <summary>
        /// Gets or sets unique identifier for the linked file.
        /// </summary>
        public string FileUID { get; set; }
    }
}
