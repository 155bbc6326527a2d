/*
 * Keeps an element only when args.OfficeVersion exactly equals one entry of a comma-separated
 * list, each entry trimmed before the comparison; a null list defaults to "12,14,15,16". With "14,
 * 16", version "16" is kept and "15" is pruned.
 */
namespace BelreVo.Office.MenuResource
{
    public class OfficeVersionPrune : Prune
    {
        string[] supportedVersions;

        public OfficeVersionPrune(string validVersions)
        {
            if (validVersions == null)
            {
                validVersions = "12,14,15,16";
            }
            supportedVersions = validVersions.Split(',');
        }

        public bool PruneElement(string officeVersion)
        {
            foreach (var version in supportedVersions)
            {
                if (version.Trim() == officeVersion)
                {
                    return false;
                }
            }

            return true;
        }

        public override PruneResult PruneElement(PruneArgs args)
        {
            return !PruneElement(args.OfficeVersion) ? PruneResult.Keep : PruneResult.Prune;
        }
    }
}
