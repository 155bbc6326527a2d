/*
 * Placeholder data item whose text the typeahead row preview skips copying.
 */
namespace BelreVo.Platform.Presentation.Typeahead
{
    internal class BlankItem : TypeaheadDataSetItem
    {
        public override string StringRepresentation
        {
            get { return "[Error] you shouldn't be able to see this text"; }
        }
    }
}
