/*
 * Exposes two modification flags and a parameterless Poll method returning nothing.
 */
namespace BelreVo.Utilities.Office.Outlook
{
    public interface ISelectionSource
    {
        bool HasSourceBeenModified { get; }
        bool HasSourceStateBeenModified { get; }
        void Poll();
    }
}
