/*
 * Base for typeahead items: a settable Category and an abstract text form.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    public abstract class TypeaheadDataSetItem
    {
        public string Category { get; set; }

        public abstract string StringRepresentation { get; }
    }
}
