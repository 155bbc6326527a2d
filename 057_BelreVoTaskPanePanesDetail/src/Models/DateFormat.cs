/*
 * Pairs a date format's display text with its output string, both fixed at construction.
 */
namespace BelreVo.TaskPane.Panes.Detail.Models
{
    public class DateFormat
    {
        public DateFormat(string display, string output)
        {
            this.Display = display;
            this.Output = output;
        }

        public string Display { get; private set; }
        public string Output { get; private set; }
    }
}
