namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Generic;
    using BelreVo.Interop.WelleDor;

    /// <summary>
    /// The high/low/close draw style category.
    /// </summary>
    public sealed class HighLowCloseDrawStyleCategory : DrawStyleCategoryBase
    {
        /// <summary>
        /// The type name is what IcsDrawStyleInfo stores as DrawStyleCategory, so changing it stops
        /// saved styles of this category from parsing back.
        /// </summary>
        private const string HighLowCloseDrawStyle = "HLC";
        private const string InternalCloseDrawStyleRole = "Close";
        private const string InternalHighDrawStyleRole = "High";
        private const string InternalLowDrawStyleRole = "Low";

        private static readonly Lazy<HighLowCloseDrawStyleCategory> InternalInstance =
            new Lazy<HighLowCloseDrawStyleCategory>(() => new HighLowCloseDrawStyleCategory());

        /// <summary>
        /// Role names double as keys of the role map a series builds for this category; the set
        /// size matches YDimensions of 3.
        /// </summary>
        private static readonly ISet<string> DrawStyleRoles = new HashSet<string>
        {
            InternalCloseDrawStyleRole,
            InternalHighDrawStyleRole,
            InternalLowDrawStyleRole
        };

        /// <summary>
        /// Only these chart styles fall in this category; the rest go to the line, OHLC or unknown
        /// categories.
        /// </summary>
        private static readonly ISet<DrawStyle> CompatibleDrawStyles = new HashSet<DrawStyle>
        {
            DrawStyle.FC_DRAW_ERROR,
            DrawStyle.FC_DRAW_HLC,
            DrawStyle.FC_DRAW_AREARANGE,
            DrawStyle.FC_DRAW_HLCROSS,
            DrawStyle.FC_DRAW_RANGEBAR,
        };

        /// <summary>
        /// Private so that Instance stays the only instance, which lets callers compare categories
        /// by reference.
        /// </summary>
        private HighLowCloseDrawStyleCategory()
        {
            // Nothing to do here besides prevent default initialization.
        }

        /// <summary>
        /// Gets a singleton instance of this category.  
        /// </summary>
        public static HighLowCloseDrawStyleCategory Instance
        {
            get
            {
                // Lazy gives thread-safe creation on first use, so every caller gets the same
                // object.
                return InternalInstance.Value;
            }
        }

        /// <summary>
        /// Gets the close draw style role.
        /// </summary>
        public string CloseDrawStyleRole
        {
            get { return InternalCloseDrawStyleRole; }
        }

        /// <summary>
        /// Gets the high draw style role.
        /// </summary>
        public string HighDrawStyleRole
        {
            get { return InternalHighDrawStyleRole; }
        }

        /// <summary>
        /// Gets the low draw style role.
        /// </summary>
        public string LowDrawStyleRole
        {
            get { return InternalLowDrawStyleRole; }
        }

        /// <summary>
        /// Gets the number of YDimensions that are used for this draw style category.
        /// </summary>
        public override int YDimensions
        {
            get
            {
                // One Y dimension per role: high, low and close.
                return 3;
            }
        }

        /// <summary>
        /// Gets the type associated with this draw style category.
        /// </summary>
        public override string Type
        {
            get
            {
                return HighLowCloseDrawStyle;
            }
        }

        /// <summary>
        /// Gets the set of roles associated with this draw style category.
        /// </summary>
        public override ISet<string> Roles
        {
            get
            {
                // Returns a copy so callers cannot change the shared static set.
                return new HashSet<string>(DrawStyleRoles);
            }
        }

        /// <summary>
        /// Gets the primary role associated with this draw style category.
        /// </summary>
        public override string PrimaryRole
        {
            get
            {
                // Close is the primary role, the same as in the OHLC category.
                return CloseDrawStyleRole;
            }
        }

        /// <summary>
        /// Gets the set of ICS_Chart FDS Draw Styles that are compatible with this type.  This collection can be any length greater than or equal to 1.
        /// </summary>
        public override ISet<DrawStyle> CompatibleFdsChartDrawStyles
        {
            get
            {
                // A copy, for the same reason as Roles.
                return new HashSet<DrawStyle>(CompatibleDrawStyles);
            }
        }

        /// <summary>
        /// A value indicating whether or not this object is equal to another object.
        /// </summary>
        /// <param name="obj">The object to compare to this instance.</param>
        /// <returns>Returns true if the objects are equal, false otherwise.</returns>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            if (GetType() != obj.GetType())
            {
                return false;
            }

            // The type check above makes this cast non-null, so it falls to the base class
            // equality.
            return this.Equals(obj as HighLowCloseDrawStyleCategory);
        }

        /// <summary>
        /// A hash code for the current object.
        /// </summary>
        /// <returns>The hash code.</returns>
        public override int GetHashCode()
        {
            // Left to the base class so it stays consistent with the equality it defines.
            return base.GetHashCode();
        }
    }
}
