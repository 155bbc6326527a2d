/*
 * Extends the shared linked-item interfaces with the PowerPoint Shape and TextRange behind a link,
 * plus two flags.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IPowerPointLinkedItem : ILinkedItem, ILinkedItemInfo
    {
        TextRange GetLinkedTextRange();

        Shape GetShape();

        bool IsTextLink();

        bool IsSelected();
    }
}
