/*
 * Prunes an element unless the stored apv expression holds for the user's ApvInfo under
 * PruningExpInterpreter. When the interpreter returns true, the element is kept.
 */
namespace BelreVo.Office.MenuResource
{
    public class ApvPruner : Prune
    {
        readonly string _apvData;

        public ApvPruner(string apvData)
        {
            _apvData = apvData;
        }

        public bool PruneElement(ApvInfo list)
        {
            return !PruningExpInterpreter.Interpret(_apvData, list, PruneInfo.PruneType.ApvPrune);
        }

        public override PruneResult PruneElement(PruneArgs args)
        {
            return !PruneElement(args.UserInfo.ApvInfo) ? PruneResult.Keep : PruneResult.Prune;
        }
    }
}
