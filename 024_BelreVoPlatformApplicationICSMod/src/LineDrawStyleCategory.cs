namespace BelreVo.Platform.Application.ICS.Model
{
    using System.Collections.Generic;
    using BelreVo.Utilities.Atlas;
    using BelreVo.Interop.WelleDor;

    /// <summary>
    /// A line draw style category; determines whether or not a draw style qualifies to be a line draw style category.
    /// </summary>
    public sealed class LineDrawStyleCategory : DrawStyleCategoryBase
    {
        /// <summary>
        /// Lazy singleton so that Instance always gives the same object.
        /// </summary>
        private static readonly Lazy<LineDrawStyleCategory> InternalInstance = new Lazy<LineDrawStyleCategory>(() => new LineDrawStyleCategory());

        /// <summary>
        /// Type string written to and read from saved style info; do not rename.
        /// </summary>
        private const string LineDrawStyle = "Line";
        private const string InternalValueDrawStyleRole = "Value";
        /// <summary>
        /// A single role, matching YDimensions of 1.
        /// </summary>
        private static readonly ISet<string> RoleSet = new HashSet<string> { InternalValueDrawStyleRole };

        /// <summary>
        /// Chart styles in this category, given as raw enum values; this includes -1. Any number
        /// with no named enum member never comes out of the id conversions, which refuse such
        /// numbers.
        /// </summary>
        private static readonly ISet<DrawStyle> DrawStyleSet = new HashSet<DrawStyle>
        {
            (DrawStyle)11,
            (DrawStyle)5,
            (DrawStyle)36,
            (DrawStyle)9,
            (DrawStyle)18,
            (DrawStyle)56,
            (DrawStyle)12,
            (DrawStyle)31,
            (DrawStyle)6,
            (DrawStyle)20,
            (DrawStyle)55,
            (DrawStyle)43,
            (DrawStyle)44,
            (DrawStyle)57,
            (DrawStyle)45,
            (DrawStyle)46,
            (DrawStyle)34,
            (DrawStyle)35,
            (DrawStyle)17,
            (DrawStyle)29,
            (DrawStyle)15,
            (DrawStyle)0,
            (DrawStyle)3,
            (DrawStyle)(-1),
            (DrawStyle)19,
            (DrawStyle)40,
            (DrawStyle)30,
            (DrawStyle)54,
            (DrawStyle)33,
            (DrawStyle)47,
            (DrawStyle)48,
            (DrawStyle)27,
            (DrawStyle)21,
            (DrawStyle)50,
            (DrawStyle)14,
            (DrawStyle)7,
            (DrawStyle)13,
            (DrawStyle)49,
            (DrawStyle)53,
            (DrawStyle)16,
            (DrawStyle)28,
            (DrawStyle)51,
            (DrawStyle)58
        };

        /// <summary>
        /// Private so Instance stays the only instance.
        /// </summary>
        private LineDrawStyleCategory()
        {
            // Nothing to do here besides prevent default initialization.
        }

        /// <summary>
        /// Gets a singleton instance of this category.  
        /// </summary>
        public static LineDrawStyleCategory Instance
        {
            get
            {
                return InternalInstance.Value;
            }
        }

        /// <summary>
        /// Gets the value draw style role.
        /// </summary>
        public string ValueDrawStyleRole
        {
            get
            {
                return InternalValueDrawStyleRole;
            }
        }

        #region Overrides of DrawStyleCategoryBase

        /// <summary>
        /// Gets the number of YDimensions that are used for this draw style category.
        /// </summary>
        public override int YDimensions
        {
            get
            {
                return 1;
            }
        }

        /// <summary>
        /// Gets the type associated with this draw style category.
        /// </summary>
        public override string Type
        {
            get
            {
                return LineDrawStyle;
            }
        }

        /// <summary>
        /// Gets the set of roles associated with this draw style category.
        /// </summary>
        public override ISet<string> Roles
        {
            get
            {
                // A copy, so the shared static set stays unchanged.
                return new HashSet<string>(RoleSet);
            }
        }

        /// <summary>
        /// Gets the primary role associated with this draw style category.
        /// </summary>
        public override string PrimaryRole
        {
            get
            {
                // The single Value role is also the primary role.
                return ValueDrawStyleRole;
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
                return new HashSet<DrawStyle>(DrawStyleSet);
            }
        }
        #endregion Overrides of DrawStyleCategoryBase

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

            // The type check makes this cast non-null; equality then comes from the base class.
            return this.Equals(obj as LineDrawStyleCategory);
        }

        /// <summary>
        /// A hash code for the current object.
        /// </summary>
        /// <returns>The hash code.</returns>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
