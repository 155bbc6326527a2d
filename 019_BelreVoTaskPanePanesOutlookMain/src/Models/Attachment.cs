namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// An attachment of the selected item as the page receives it (JSON): its names and content.
    /// </summary>
    public class Attachment
    {
        public string DisplayName { get; set; }
        public string FileName { get; set; }
        public string Content { get; set; }
    }
}
