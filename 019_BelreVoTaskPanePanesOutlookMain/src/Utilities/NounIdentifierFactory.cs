/*
 * Returns a new EnglishNounIdentifier on every call, whatever the text's language.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public class NounIdentifierFactory
    {
        public static NounIdentifier GetNounIdentifierService()
        {
            return new EnglishNounIdentifier();
        }
    }
}
