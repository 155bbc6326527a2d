namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// The calendar holding the selected meeting as the page receives it (JSON): its owner and name.
    /// </summary>
    public class Calendar
    {
        public string Owner { get; set; }
        public string Name { get; set; }
    }
}
