namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Class used to store attachment information
    /// </summary>
    public class OutlookAttachment
    {
        /// <summary>
        /// Index of COM object
        /// </summary>
        public int Index { get; private set; }

        /// <summary>
        /// FileName on disk
        /// </summary>
        public string FileName { get; private set; }

        /// <summary>
        /// Name on attachment (Case-C2511)
        /// </summary>
        public string DisplayName { get; private set; }
        
        /// <summary>
        /// Indicator if attachment is hidden in Outlook (via  PR_ATTACH_FLAGS property).
        /// </summary>
        public bool IsHidden { get; private set; }

        /// <summary>
        /// Standard constructor
        /// </summary>
        /// <param name="fileName">FileName</param>
        /// <param name="displayName">DisplayName</param>
        /// <param name="isHidden">IsHidden</param>
        public OutlookAttachment(string fileName, string displayName, bool isHidden) : this(-1, fileName, displayName, isHidden)
        {
        }

        /// <summary>
        /// Standard constructor
        /// </summary>
        /// <param name="index">Index</param>
        /// <param name="fileName">FileName</param>
        /// <param name="displayName">DisplayName</param>
        /// <param name="isHidden">IsHidden</param>
        public OutlookAttachment(int index, string fileName, string displayName, bool isHidden)
        {
            // The two-argument constructor sets Index to -1, so a negative index means the
            // attachment was not created from an indexed COM attachment.
            Index = index;
            FileName = fileName;
            DisplayName = displayName;
            IsHidden = isHidden;
        }
    }
}
