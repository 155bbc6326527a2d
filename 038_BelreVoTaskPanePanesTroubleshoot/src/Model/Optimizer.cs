/*
 * Holds an optimizer's id and description, both settable after construction.
 */
namespace BelreVo.TaskPane.Panes.Troubleshooting.Model
{
    public class Optimizer
    {
        public string Id { get; set; }
        public string Description { get; set; }

        public Optimizer(string id, string description)
        {
            Id = id;
            Description = description;
        }
    }
}
