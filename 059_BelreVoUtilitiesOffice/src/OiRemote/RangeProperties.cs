/*
 * Names the properties that can be read from a cell range and files many of them into groups. The
 * PropertyGroup class is an attribute for fields that may be applied more than once to the same
 * field, and its group is fixed when it is constructed. Members of RangeInfoProperties carry
 * PropertyGroupAttribute marks naming a RangePropertyTypes group. Those from FONTCOLOR to INTERIOR
 * are marked FORMAT, and the six border members are marked both BORDER and FORMAT. No member in
 * this file is marked ALL or UNGROUPED.
 */
using System;

namespace BelreVo.Utilities.Office.OiRemote
{
    public enum RangePropertyTypes
    {
        ALL,
        FORMAT,
        BORDER,
        UNGROUPED
    }

    /// <summary>
    /// AttributeTargets.Field restricts use to fields, which covers enum members; AllowMultiple =
    /// true lets one member carry several group marks.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = true, Inherited = true)]
    internal class PropertyGroup : Attribute
    {
        public PropertyGroup(RangePropertyTypes propertyType)
        {
            PropertyGroupType = propertyType;
        }

        /// <summary>
        /// Get-only and set only by the constructor, so an attribute instance never changes its
        /// group.
        /// </summary>
        public RangePropertyTypes PropertyGroupType { get; }
    }

    public enum RangeInfoProperties
    {
        /// <summary>
        /// WORKSHEETNAME through SPILLPARENTADDRESS carry no group mark, so they belong to neither
        /// FORMAT nor BORDER.
        /// </summary>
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
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  FONTCOLOR,

        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  FILLCOLOR,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  NUMBERFORMAT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  HIDDEN,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  ROWHIDDEN,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  COLUMNHIDDEN,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  HORIZONTALALIGNMENT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  VERTICALALIGNMENT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  HEIGHT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  WIDTH,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  ROWHEIGHT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  COLUMNWIDTH,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  WRAPTEXT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  USESTANDARDWIDTH,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  USESTANDARDHEIGHT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  FORMULAHIDDEN,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  TOP,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  LEFT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  MERGECELLS,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  READINGORDER,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  SHRINKTOFIT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  NUMBERFORMATLOCAL,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  STYLENAME,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  ORIENTATION,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  INDENTLEVEL,
        /// <summary>
        /// FONT and INTERIOR are marked FORMAT like the single-value formatting members before
        /// them.
        /// </summary>
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  FONT,
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  INTERIOR,

        /// <summary>
        /// VALIDATION sits between the format and border members but has no mark, so it falls
        /// outside both groups.
        /// </summary>
        VALIDATION,

        // Property Type BORDER
        [PropertyGroupAttribute(RangePropertyTypes.BORDER)]
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  DIAGONALDOWN,

        /// <summary>
        /// Like DIAGONALDOWN above, each border member is marked with both BORDER and FORMAT, so it
        /// belongs to each of the two groups.
        /// </summary>
        [PropertyGroupAttribute(RangePropertyTypes.BORDER)]
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  DIAGONALUP,

        [PropertyGroupAttribute(RangePropertyTypes.BORDER)]
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  EDGEBOTTOM,

        [PropertyGroupAttribute(RangePropertyTypes.BORDER)]
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  EDGELEFT,

        [PropertyGroupAttribute(RangePropertyTypes.BORDER)]
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  EDGERIGHT,

        [PropertyGroupAttribute(RangePropertyTypes.BORDER)]
        [PropertyGroupAttribute(RangePropertyTypes.FORMAT)]  EDGETOP,
    }
}
