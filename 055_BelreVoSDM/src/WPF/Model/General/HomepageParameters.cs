/*
 * Groups what the homepage binds to: the shared recent-local-files and favorite-sites singletons,
 * and whether the app runs standalone.
 */
using DMUtilities;

namespace BelreVo.SDM.WPF.Model.General
{
    public class HomepageParameters
    {
        public LastOpenedLocalFiles LocalFileLinks
        {
            get { return LastOpenedLocalFiles.Instance; }
        }

        public FavoriteSites FavoriteRemoteLinks
        {
            get { return FavoriteSites.Instance; }
        }

        public bool IsStandaloneMode
        {
            get { return Globals.IsStandalone(); }
        }
    }
}
