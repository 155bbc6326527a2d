/*
 * Pairs a statistic id with its description; StatisticsViewModel uses the id as the label and
 * handler key.
 */
namespace BelreVo.TaskPane.Panes.Troubleshooting.Model
{
    public class Statistic
    {
        public string Id { get; set; }
        public string Description { get; set; }

        public Statistic(string id, string description)
        {
            Id = id;
            Description = description;
        }
    }
}
