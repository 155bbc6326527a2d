using System;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// Groups used to pick range properties; ALL stands for every property, whatever its group.
    /// </summary>
    public enum RangePropertyTypes
    {
        ALL,
        FORMAT,
        BORDER,
        UNGROUPED
    }

    /// <summary>
    /// AllowMultiple lets one field sit in several groups, as the border members do with BORDER and
    /// FORMAT.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = true, Inherited = true)]
    internal class PropertyGroup : Attribute
    {
        public PropertyGroup(RangePropertyTypes propertyType)
        {
            PropertyGroupType = propertyType;
        }

        public RangePropertyTypes PropertyGroupType { get; }
    }

    /// <summary>
    /// Properties readable from a range; members with no PropertyGroup attribute fall under
    /// UNGROUPED.
    /// </summary>
    public enum RangeInfoProperties
    {
        WORKSHEETNAME,
        WORKBOOKNAME,
        FORMULA,
        FORMULAARRAY,
        TEXT,
        ROW,
        COLUMN,
        PREFIXCHARACTER,
        ALLOWEDIT,
        HASARRAY,
        HASFORMULA,
        LOCKED,
        SPILLINGTORANGEADDRESS,
        SPILLPARENTADDRESS,

        // Property Type FORMAT
        [PropertyGroup(RangePropertyTypes.FORMAT)]  FONTCOLOR,

        [PropertyGroup(RangePropertyTypes.FORMAT)]  FILLCOLOR,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  NUMBERFORMAT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  HIDDEN,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  ROWHIDDEN,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  COLUMNHIDDEN,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  HORIZONTALALIGNMENT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  VERTICALALIGNMENT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  HEIGHT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  WIDTH,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  ROWHEIGHT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  COLUMNWIDTH,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  WRAPTEXT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  USESTANDARDWIDTH,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  USESTANDARDHEIGHT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  FORMULAHIDDEN,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  TOP,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  LEFT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  MERGECELLS,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  READINGORDER,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  SHRINKTOFIT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  NUMBERFORMATLOCAL,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  STYLENAME,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  ORIENTATION,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  INDENTLEVEL,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  FONT,
        [PropertyGroup(RangePropertyTypes.FORMAT)]  INTERIOR,

        /// <summary>
        /// VALIDATION carries no group, so a FORMAT request leaves it out even though it sits among
        /// the format members.
        /// </summary>
        VALIDATION,

        // Property Type BORDER
        [PropertyGroup(RangePropertyTypes.BORDER)]
        [PropertyGroup(RangePropertyTypes.FORMAT)]  DIAGONALDOWN,

        [PropertyGroup(RangePropertyTypes.BORDER)]
        [PropertyGroup(RangePropertyTypes.FORMAT)]  DIAGONALUP,

        [PropertyGroup(RangePropertyTypes.BORDER)]
        [PropertyGroup(RangePropertyTypes.FORMAT)]  EDGEBOTTOM,

        [PropertyGroup(RangePropertyTypes.BORDER)]
        [PropertyGroup(RangePropertyTypes.FORMAT)]  EDGELEFT,

        [PropertyGroup(RangePropertyTypes.BORDER)]
        [PropertyGroup(RangePropertyTypes.FORMAT)]  EDGERIGHT,

        [PropertyGroup(RangePropertyTypes.BORDER)]
        [PropertyGroup(RangePropertyTypes.FORMAT)]  EDGETOP,
    }
}
