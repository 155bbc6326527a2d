/*
 * Defines a fixed set of attribute kinds, each a static instance pairing an AttrType with the XML
 * attribute name it stands for, mostly taken from Constants. Inside this namespace the name
 * Attribute resolves to this class rather than System.Attribute, which is how LicensePrune can
 * read Attribute.AttrType. Equality and hashing depend on name and type, not on reference, so
 * instances behave as value-like keys.
 */
namespace BelreVo.Office.MenuResource
{
    public sealed class Attribute
    {
        public string AttrName { get; private set; }

        public enum AttrType
        {
            VersionSets,
            ValidOfficeVersion,
            Label,
            CaptionContains,
            Caption,
            OrSet,
            AndSet,
            ExpireIn,
            WarnIn,
            InternalUser,
            Default,
            CustomToolBar,
            AtlasVersion,
            Caccess,
            AtlasFeature,
            NodeLogic,
            Apv
        };

        public AttrType Type { get; private set; }

        /// <summary>
        /// Private, so the static fields below are the only instances of the class.
        /// </summary>
        private Attribute(AttrType type, string attrName)
        {
            Type = type;
            AttrName = attrName;
        }

        public static readonly Attribute VersionSets =
            new Attribute(AttrType.VersionSets, Constants.VersionSets);

        public static readonly Attribute ValidOfficeVersion =
            new Attribute(AttrType.ValidOfficeVersion, Constants.ValidOfficeVersions);

        public static readonly Attribute CaptionContains =
            new Attribute(AttrType.CaptionContains, Constants.CaptionContains);

        /// <summary>
        /// Label and Caption use literals equal to Constants.Label and Constants.Caption.
        /// </summary>
        public static readonly Attribute Label = new Attribute(AttrType.Label, "label");

        public static readonly Attribute Caption = new Attribute(AttrType.Caption, "Caption");

        public static readonly Attribute OrSet = new Attribute(AttrType.OrSet, Constants.OrSet);

        public static readonly Attribute AndSet = new Attribute(AttrType.AndSet, Constants.AndSet);

        public static readonly Attribute ExpireIn = new Attribute(AttrType.ExpireIn, Constants.ExpireIn);

        public static readonly Attribute WarnIn = new Attribute(AttrType.WarnIn, Constants.WarnIn);

        public static readonly Attribute InternalUser =
            new Attribute(AttrType.InternalUser, Constants.InternalUsers);

        public static readonly Attribute Default = new Attribute(AttrType.Default, Constants.Default);

        public static readonly Attribute CustomToolBar =
            new Attribute(AttrType.CustomToolBar, Constants.ToolBar);

        public static readonly Attribute AtlasVersion =
            new Attribute(AttrType.AtlasVersion, Constants.AtlasVersion);

        public static readonly Attribute Caccess = new Attribute(AttrType.Caccess, Constants.Caccess);

        public static readonly Attribute Apv = new Attribute(AttrType.Apv, Constants.APV);

        public static readonly Attribute AtlasFeature =
            new Attribute(AttrType.AtlasFeature, Constants.AtlasFeature);

        public static readonly Attribute NodeLogic = new Attribute(AttrType.NodeLogic, Constants.NodeLogic);


        /// <summary>
        /// Hashing uses only the name. This stays consistent with Equals because equal instances
        /// always share a name; two kinds with the same name would only share a hash bucket.
        /// </summary>
        public override int GetHashCode()
        {
            return AttrName.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            var ab = (Attribute) obj;
            // Both name and type must match, so two kinds that share one name stay distinct.
            return AttrName == ab.AttrName && Type == ab.Type;
        }
    }
}
