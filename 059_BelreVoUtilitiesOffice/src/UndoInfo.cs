/*
 * Carries a flag for using UndoConnector and its entry text, which is empty by default.
 */
namespace BelreVo.Utilities.Office
{
    public class UndoInfo
    {
        public bool UseUndoConnector;
        public string UndoEntryText = "";
    }
}
