/*
 * Adds left and top float positions to the shared linked-item interfaces.
 */
namespace BelreVo.Utilities.Office.Word.Interfaces
{
    public interface IWordLinkedItem : ILinkedItem, ILinkedItemInfo
    {
        float LeftPosition { get; }
        float TopPosition { get; }
    }
}
