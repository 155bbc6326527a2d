namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// The answer to a page's request that succeeds or fails with a message (JSON).
    /// </summary>
    public class SuccessResponse
    {
        public bool Success { get; set; }
        public string ErrorMsg { get; set; }
    }
}
