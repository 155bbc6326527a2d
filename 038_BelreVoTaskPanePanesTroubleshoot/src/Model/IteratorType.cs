/*
 * Pairs an iteration type id with its description for the iterator choice list.
 */
namespace BelreVo.TaskPane.Panes.Troubleshooting.Model
{
    public class IteratorType
    {
        public string Id { get; set; }
        public string Description { get; set; }

        public IteratorType(string id, string desc)
        {
            Id = id;
            Description = desc;
        }
    }
}
