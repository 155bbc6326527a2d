/*
 * Pairs an action id with its description; ActionsViewModel shows the id as the label and runs the
 * action by it.
 */
using System;

namespace BelreVo.TaskPane.Panes.Troubleshooting.Model
{
    public class Action
    {
        public string Id { get; set; }
        public string Description { get; set; }

        public Action(string id, string description)
        {
            Id = id;
            Description = description;
        }
    }
}
