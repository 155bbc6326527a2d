/*
 * Keeps an element only when its flag, set solely by the exact string true, matches whether the
 * user is in-house or morphed, so a false flag removes it for those users.
 */
namespace BelreVo.Office.MenuResource
{
    public class InternalUserPrune : Prune
    {
        private readonly bool _internalUsersOnly;

        public InternalUserPrune(string internalUsersOnly)
        {
            _internalUsersOnly = internalUsersOnly == "true";
        }

        public override PruneResult PruneElement(PruneArgs args)
        {
            return (_internalUsersOnly != (args.UserInfo.CaccessInfo.isInhouse() || args.UserInfo.IsMorphed)) ? PruneResult.Prune : PruneResult.Keep;
        }
    }
}
