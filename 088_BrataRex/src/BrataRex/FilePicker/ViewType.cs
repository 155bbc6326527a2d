namespace BrataRex.FilePicker
{
    /// <summary>
    /// Controls limit the files and folders that the picker specified by the DrivePickerOptions parameter interacts with. Use None if
    /// you wish to use both Files and Folder AND the SelectionMode of Pick.
    /// </summary>
    public enum ViewType
    {
        /// <summary>
        /// Lets files and folders both be picked.
        /// </summary>
        None,
        Files,
        Folders
    }
}
