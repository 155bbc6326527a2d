/*
 * Tree of format choices: a category node owns an observable list of format leaves built from the
 * strings passed in, and both node types share one base so they can sit in the same collection.
 */
using System.Collections.ObjectModel;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public abstract class FormulaFormatViewModelBase
    {
        protected FormulaFormatViewModelBase()
        {
        }
    }

    public class FormulaFormatViewModel : FormulaFormatViewModelBase
    {
        public FormulaFormatViewModel(string format)
        {
            Format = format;
        }

        public string Format { get; set; }
    }

    public class FormulaFormatCategoryViewModel : FormulaFormatViewModelBase
    {
        /// <summary>
        /// Each subformat string becomes one leaf, in the order given; with no subformats, the
        /// category's list is empty.
        /// </summary>
        public FormulaFormatCategoryViewModel(string category, params string[] subformats)
        {
            Category = category;
            SubFormats = new ObservableCollection<FormulaFormatViewModelBase>();

            foreach (string subform in subformats)
            {
                SubFormats.Add(new FormulaFormatViewModel(subform));
            }
        }

        public string Category { get; set; }
        public ObservableCollection<FormulaFormatViewModelBase> SubFormats { get; set; }
    }
}
