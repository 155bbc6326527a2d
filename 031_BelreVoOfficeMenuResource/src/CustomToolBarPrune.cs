/*
 * Decides whether an element stays based on a caccess expression. A null expression prunes and an
 * empty one keeps; otherwise CaccessPrune evaluates it against the user's CaccessInfo, and its
 * verdict maps to Prune or Keep.
 */
namespace BelreVo.Office.MenuResource
{
    public class CustomToolBarPrune : Prune
    {
        readonly string _caccess;

        public CustomToolBarPrune(string caccess)
        {
            _caccess = caccess;
            
        }

        public override PruneResult PruneElement(PruneArgs args)
        {
            // caccess cannot be null
            if (_caccess == null)
            {
                return PruneResult.Prune;
            }

            if (_caccess.Length == 0)
            {
                return PruneResult.Keep;
            }

            return !new CaccessPrune(_caccess).PruneElement(args.UserInfo.CaccessInfo) ? PruneResult.Keep : PruneResult.Prune;
        }
    }
}
