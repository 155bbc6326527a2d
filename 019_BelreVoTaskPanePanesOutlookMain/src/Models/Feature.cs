/*
 * Plain settable pair of a feature's enabled flag and its dependent report name.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    public class Feature
    {
        public string? DependentReport { get; set; }

        public bool IsEnabled { get; set; }
    }
}
