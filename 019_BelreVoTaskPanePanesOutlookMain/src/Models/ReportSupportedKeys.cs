using BelreVo.Utilities.Office.Outlook;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Used as an entry into the _reportSupportFlags dictionary in the ReportsStateMapping class.
    /// </summary>
    public class ReportSupportedKeys
    {
        /// <summary>
        /// Name of the category to be supported. 
        /// </summary>
        public string CategoryName;

        /// <summary>
        /// Windows type is used to determine whether to show supported flags from ReportKey or InspectorReportKey.
        /// </summary>
        public OutlookHandleType WindowType;

        /// <summary>
        /// The constructor of ReportSupportedKeys, which sets the key content to what the caller of this class needs.
        /// </summary>
        /// <param name="categoryName">The name of the category to be supported</param>
        /// <param name="windowType">BelreVo.Utilities.Office.Outlook.OutlookHandleType.EMAIL_WINDOW_TYPE or BelreVo.Utilities.Office.Outlook.OutlookHandleType.MESSAGE_WINDOW_TYPE</param>
        public ReportSupportedKeys(string categoryName, OutlookHandleType windowType)
        {
            CategoryName = categoryName;
            WindowType = windowType;
        }

        /// <summary>
        /// Overriding this function is required when overriding the Equals method in order to be used as dictionary keys.
        /// </summary>
        /// <returns>Key's hashcode</returns>
        public override int GetHashCode()
        {
            // The concatenated string is never null, so this always hashes the category name alone
            // and throws when CategoryName is null; the window type only affects Equals.
            return (WindowType.GetHashCode().ToString() + CategoryName) != null ? 31 * CategoryName.GetHashCode() : 0;
        }

        /// <summary>
        /// Overriding the equals function so that two dictionaries with the same keys can yield a true reading.
        /// The class variables categoryName and associatedDoc compose of a unique set of keys into the dictionary entry.  
        /// </summary>
        /// <param name="obj">Object that will be checked for equality to the first object.</param>
        /// <returns>A boolean that represents whether or not the two dictionaries contain the same key.</returns>
        public override bool Equals(object obj)
        {

            ReportSupportedKeys key = obj as ReportSupportedKeys;
            // Both fields must match, so the same category in the two window types gives two
            // separate cache entries.
            return key != null && key.CategoryName == CategoryName && key.WindowType == WindowType;

        }
    }
}
