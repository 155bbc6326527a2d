/*
 * Combines several child prune rules, read from one attribute value, into a single verdict. The
 * constructor splits text like [caccess=A][apv=B] on brackets, turns each key into a PruneInfo and
 * builds the child with Prune.PruneFactory. OrSetPrune and AndSetPrune then fold the children's
 * results with a fixed precedence.
 */
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.MenuResource
{
    public abstract class LogicalSetPrune : Prune
    {
        private readonly List<Prune> _prunes = new List<Prune>();

        private readonly string _setName;

        protected LogicalSetPrune(string setName, string setStr)
        {
            // A null or empty value is logged and treated as empty, leaving no children, so both
            // set kinds report Ignore.
            if (string.IsNullOrEmpty(setStr))
            {
                Log.Error("Value of Attribute " + setName + " is null or empty");
                setStr = "";
            }
            _setName = setName;
            // Text between brackets also becomes a piece, so the space in [a=b] [c=d] is logged as
            // unrecognized.
            foreach (var pruneStr in setStr.Split(new[] { ']', '[' }, System.StringSplitOptions.RemoveEmptyEntries))
            {
                var pruneStrs = pruneStr.Split(new []{'='});
                // A piece must contain exactly one =, so a value that itself contains = is logged
                // and skipped.
                if(pruneStrs.Length != 2)
                    Log.Error(string.Format("Unrecognized string in {0}: {1}", _setName, pruneStr));
                else
                {
                    // An unknown key yields a null PruneInfo from the factory, which is passed on
                    // as is.
                    var prune = Prune.PruneFactory(PruneInfo.PruneInfoFactory(pruneStrs[0].Trim()), pruneStrs[1].Trim());
                    _prunes.Add(prune);
                }
            }
        }

        public override PruneResult PruneElement(PruneArgs args)
        {
            return PruneElementImpl(args, _prunes);
        }

        protected abstract PruneResult PruneElementImpl(PruneArgs args, List<Prune> prunes);
    }

    public class OrSetPrune : LogicalSetPrune
    {
        public OrSetPrune(string orset) : base("or-set", orset)
        {
        }

        protected override PruneResult PruneElementImpl(PruneArgs args, List<Prune> prunes)
        {
            // Keep beats everything, then Change; the set is ignored only when every child ignores
            // or there are none, and otherwise it prunes, so Ignore plus Prune gives Prune.
            // Children may be evaluated up to three times.
            if (prunes.Any(prune => prune.PruneElement(args) == PruneResult.Keep))
                return PruneResult.Keep;

            if (prunes.Any(prune => prune.PruneElement(args) == PruneResult.Change))
                return PruneResult.Change;

            if (prunes.All(prune => prune.PruneElement(args) == PruneResult.Ignore)) //Ignore if there is no child prune or all of prunes return Ignore
                return PruneResult.Ignore;

            return PruneResult.Prune;
        }
    }

    public class AndSetPrune : LogicalSetPrune
    {
        public AndSetPrune(string set) : base("and-set", set)
        {
        }

        protected override PruneResult PruneElementImpl(PruneArgs args, List<Prune> prunes)
        {
            // Mirror of the or-set: any Prune wins, then Change, then all-Ignore, otherwise Keep,
            // so Ignore plus Keep gives Keep.
            if (prunes.Any(prune => prune.PruneElement(args) == PruneResult.Prune))
                return PruneResult.Prune;

            if (prunes.Any(prune => prune.PruneElement(args) == PruneResult.Change))
                return PruneResult.Change;

            if (prunes.All(prune => prune.PruneElement(args) == PruneResult.Ignore)) //Ignore if there is no child prune or all of prunes return Ignore
                return PruneResult.Ignore;

            return PruneResult.Keep;
        }
    }
}
