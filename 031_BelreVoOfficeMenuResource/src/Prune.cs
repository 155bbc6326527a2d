/*
 * Defines the base for the prune rules. Each rule is built from one PruneInfo and the value of the
 * node attribute it evaluates. It reports whether an XML element should be removed, changed or
 * kept, and for Change it supplies new attribute values. PruneFactory maps the rule type to its
 * concrete class.
 */
using System;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.MenuResource
{
    public abstract class Prune
    {
        /// <summary>
        /// Only Prune makes the Pruner remove an element. Change makes it rewrite the listed
        /// attributes, and Ignore marks an answer that does not count in an or-combination.
        /// </summary>
        public enum PruneResult
        {
            Prune,
            Change,
            Keep,
            Ignore
        }

        public abstract PruneResult PruneElement(PruneArgs args);

        /// <summary>
        /// The Pruner calls this only after PruneElement returned Change, so a rule needs to
        /// override it only if it can return Change.
        /// </summary>
        public virtual string GetNewValue(PruneArgs args, Attribute attr, string value = null)
        {
            throw new NotImplementedException("This kind of prune is not expected to change the attribute in xml node");
        }

        /// <summary>
        /// The value is the text of the evaluated attribute, or null when the node lacks it; the
        /// user-info and license rules take no value. An unknown type is logged and gives null.
        /// </summary>
        public static Prune PruneFactory(PruneInfo pruneInfo, string value)
        {
            switch (pruneInfo.Type)
            {
                case PruneInfo.PruneType.CaccessPrune:
                    return new CaccessPrune(value);
                case PruneInfo.PruneType.OrSetPrune:
                    return new OrSetPrune(value);
                case PruneInfo.PruneType.AndSetPrune:
                    return new AndSetPrune(value);
                case PruneInfo.PruneType.InternalUserPrune:
                    return new InternalUserPrune(value);
                case PruneInfo.PruneType.UserInfoPrune:
                    return new UserInfoPrune();
                case PruneInfo.PruneType.LicensePrune:
                    return new LicensePrune();
                case PruneInfo.PruneType.CustomToolbarPrune:
                    return new CustomToolBarPrune(value);
                case PruneInfo.PruneType.OfficeVersionPrune:
                    return new OfficeVersionPrune(value);
                case PruneInfo.PruneType.ApvPrune:
                    return new ApvPruner(value);
                default:
                    Log.Error("Invalid input for PruneFactory: " + pruneInfo.Type);
                    return null;
            }
        }
    }
}
