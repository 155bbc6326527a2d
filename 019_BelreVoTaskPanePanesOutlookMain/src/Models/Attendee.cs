namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// An attendee of the selected meeting as the page receives it (JSON).
    /// </summary>
    public class Attendee
    {
        public string Name { get; set; }
        public string Email { get; set; }
        public int TypeOfAttendee { get; set; }
        public bool IsOrganizer { get; set; }
    }
}
