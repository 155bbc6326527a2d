/*
 * Describes each prune kind: the element attribute it evaluates, the attribute removed afterwards,
 * the attributes it may change, and an XPath selecting the elements to visit. Each XPath comes
 * from replacing attr in a descendant template with the attribute's name, selecting descendants
 * that carry it. PruneInfoFactory hands out the shared static instances by attribute key, as
 * LogicalSetPrune does for each set entry.
 */
using BelreVo.Utilities.Atlas;

namespace BelreVo.Office.MenuResource
{
    /// <summary>
    /// PruneInfo that to be used for prune so as to PruneFactory
    /// </summary>
    public sealed class PruneInfo
    {
        public enum PruneType
        {
            InternalUserPrune,
            UserInfoPrune,
            CaccessPrune,
            AtlasVersionPrune,
            AtlasFeaturePrune,
            VersionSetsPrune, 
            OrSetPrune,
            AndSetPrune,
            LicensePrune,
            CustomToolbarPrune,
            OfficeVersionPrune,
            ApvPrune
        };

        //Prune Infos for reuse rather than create every time
        public static readonly PruneInfo InternalUserPruneInfo = new PruneInfo(
            attrToEval: Attribute.InternalUser, attrToRemove: Attribute.InternalUser,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.InternalUser.AttrName),
            attrsToModify: null, type: PruneType.InternalUserPrune);

        /// <summary>
        /// Evaluates no attribute and removes the caption filter attribute, but may rewrite caption
        /// and label.
        /// </summary>
        public static readonly PruneInfo UserInfoPruneInfo = new PruneInfo(
            attrToEval: null, attrToRemove: Attribute.CaptionContains,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.CaptionContains.AttrName),
            attrsToModify: new[] { Attribute.Caption, Attribute.Label }, type: PruneType.UserInfoPrune);

        public static readonly PruneInfo CaccessPruneInfo = new PruneInfo(
            attrToEval: Attribute.Caccess, attrToRemove: Attribute.Caccess,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.Caccess.AttrName),
            attrsToModify: null, type: PruneType.CaccessPrune);

        public static readonly PruneInfo OrSetPruneInfo = new PruneInfo(
            attrToEval: Attribute.OrSet, attrToRemove: Attribute.OrSet,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.OrSet.AttrName),
            attrsToModify: null, type: PruneType.OrSetPrune);

        public static readonly PruneInfo AndSetPruneInfo = new PruneInfo(
            attrToEval: Attribute.AndSet, attrToRemove: Attribute.AndSet,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.AndSet.AttrName),
            attrsToModify: null, type: PruneType.AndSetPrune);

        /// <summary>
        /// The inserted name ends with and @ plus the second name, so only elements carrying both
        /// the expiry and warning attributes match; nothing is evaluated or removed, and only those
        /// two attributes may change.
        /// </summary>
        public static readonly PruneInfo LicensePruneInfo = new PruneInfo(
            attrToEval: null, attrToRemove: null,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.ExpireIn.AttrName + " and @" + Attribute.WarnIn.AttrName),
            attrsToModify: new[] { Attribute.ExpireIn, Attribute.WarnIn }, type: PruneType.LicensePrune);

        public static readonly PruneInfo CustomToolbarPruneInfo = new PruneInfo(
            attrToEval: Attribute.Default, attrToRemove: null,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.CustomToolBar.AttrName).Replace("*","ToolBar") + "/*",
            attrsToModify: null, type: PruneType.CustomToolbarPrune);

        public static readonly PruneInfo OfficeVersionPruneInfo = new PruneInfo(
            attrToEval: Attribute.ValidOfficeVersion, attrToRemove: Attribute.ValidOfficeVersion,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.ValidOfficeVersion.AttrName),
            attrsToModify: null, type: PruneType.OfficeVersionPrune);

        public static readonly PruneInfo ApvPruneInfo = new PruneInfo(
            attrToEval: Attribute.Apv, attrToRemove: Attribute.Apv,
            xPath: "./descendant::*[@attr]".Replace("attr", Attribute.Apv.AttrName),
            attrsToModify: null, type: PruneType.ApvPrune);

        /// <summary>
        /// The Attribute of Prune Element to Evaluate
        /// </summary>
        public Attribute AttrToEval { get; private set; }

        /// <summary>
        /// The Attribute of element of Prune Info to Remove
        /// </summary>
        public Attribute AttrToRemove { get; private set; }

        /// <summary>
        /// XPath to use for evaluation and remove
        /// </summary>
        public string XPath { get; private set; }

        /// <summary>
        /// The Attribute of element may be modified by prune
        /// </summary>
        public Attribute[] AttrsMayModify;
        /// <summary>
        /// AttrsMayModify and Type are public settable fields on shared static instances, so
        /// assigning them affects every user of that instance.
        /// </summary>
        public PruneType Type;

        /// <summary>
        /// Private, so the static fields above are the only instances.
        /// </summary>
        private PruneInfo(Attribute attrToEval, Attribute attrToRemove, string xPath, Attribute[] attrsToModify,
            PruneType type)
        {
            AttrToEval = attrToEval;
            AttrToRemove = attrToRemove;
            XPath = xPath;
            AttrsMayModify = attrsToModify;
            Type = type;
        }

        /// <summary>
        /// Matches keys case-sensitively and knows six of them, so the user-info, license and
        /// custom-toolbar infos are not reachable here; any other key is logged and gives null.
        /// </summary>
        public static PruneInfo PruneInfoFactory(string attr)
        {
            switch (attr)
            {
                case "InternalUsersOnly":
                    return InternalUserPruneInfo;
                case "caccess":
                    return CaccessPruneInfo;
                case "validPCOfficeVersions":
                    return OfficeVersionPruneInfo;
                case "and-set":
                    return AndSetPruneInfo;
                case "or-set":
                    return OrSetPruneInfo;
                case "apv":
                    return ApvPruneInfo;
                default:
                    Log.Error("Invalid input for PruneInfoFactory: " + attr);
                    return null;
            }
        }
    }
}
