/*
 * Two refresh entry points: a plain refresh and one triggered by user interaction.
 */
namespace BelreVo.Platform.Browser
{
    public interface RefreshActions
    {
        void Refresh();

        void RefreshFromUserInteraction();
    }
}
