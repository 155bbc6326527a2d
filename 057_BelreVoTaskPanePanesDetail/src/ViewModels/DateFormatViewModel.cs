using BelreVo.TaskPane.Panes.Detail.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public class DateFormatViewModel : ViewModelBase
    {
        /// <summary>
        /// Created once in the constructor and never replaced, so Display and Output do not change
        /// after construction.
        /// </summary>
        private DateFormat _dateFormat;

        /// <summary>
        /// Constructor for new a new view model with a format fqlo and format string.
        /// </summary>
        /// <param name="display"></param>
        /// <param name="output"></param>
        public DateFormatViewModel(string display, string output)
        {
            // Both strings are passed through unchanged; a null value simply shows as empty.
            _dateFormat = new DateFormat(display, output);
        }

        /// <summary>
        /// Property for the format type for the dates.
        /// </summary>
        public string Display
        {
            get { return _dateFormat.Display; }
        }

        /// <summary>
        /// Property for the fqlo formula to query to get the data.
        /// </summary>
        public string Output
        {
            get { return _dateFormat.Output; }
        }
    }
}
