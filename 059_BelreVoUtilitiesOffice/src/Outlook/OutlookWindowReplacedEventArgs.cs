namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Outlook specific event args for WindowReplaced event
    /// </summary>
    public class OutlookWindowReplacedEventArgs : System.EventArgs
    {
        /// <summary>
        /// May be null, meaning no previewer window is visible any more.
        /// </summary>
        public OutlookWindowRef WindowRef { get; set; }

        public OutlookWindowReplacedEventArgs(OutlookWindowRef windowRef)
        {
            WindowRef = windowRef;
        }
    }
}
