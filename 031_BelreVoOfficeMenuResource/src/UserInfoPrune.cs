/*
 * A rule that always answers Change. In each attribute the Pruner lets it modify, it fills the
 * "<user>" and "<serial>" placeholders with the current user's upper-cased username and serial; a
 * missing attribute stays missing.
 */
using System;

namespace BelreVo.Office.MenuResource
{
    public class UserInfoPrune: Prune
    {
        public override PruneResult PruneElement(PruneArgs args)
        {
            return PruneResult.Change;
        }

        public override string GetNewValue(PruneArgs args, Attribute attr, string value = null)
        {
            if (value == null)
            {
                return null;
            }
            return value.Replace("<user>", args.UserInfo.Username).Replace("<serial>", args.UserInfo.Serial);
        }
    }
}
