/*
 * Standard editing commands for a browser view: copy, cut, paste, delete, select all, undo and
 * redo.
 */
namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// Various edit methods
    /// </summary>
    public interface EditActions
    {
        void Copy();
        void Delete();
        void SelectAll();
        void Paste();
        void Cut();
        void Redo();
        void Undo();
    }
}
