namespace BelreVo.Platform.Application.ICS.Model
{
    using System.Collections.Generic;
    using BelreVo.Utilities.Atlas;
    using BelreVo.Interop.WelleDor;
    
    /// <summary>
    /// The open/high/low/close draw style category.
    /// </summary>
    public sealed class OpenHighLowCloseDrawStyleCategory : DrawStyleCategoryBase
    {
        /// <summary>
        /// Type string persisted in style info; renaming it breaks reading back saved styles.
        /// </summary>
        private const string OpenHighLowCloseDrawStyle = "OHLC";
        private const string InternalOpenDrawStyleRole = "Open";
        private const string InternalCloseDrawStyleRole = "Close";
        private const string InternalHighDrawStyleRole = "High";
        private const string InternalLowDrawStyleRole = "Low";

        private static readonly Lazy<OpenHighLowCloseDrawStyleCategory> InternalInstance = new Lazy<OpenHighLowCloseDrawStyleCategory>(() => new OpenHighLowCloseDrawStyleCategory());

        /// <summary>
        /// Four roles, matching YDimensions of 4; Close, High and Low use the same strings as the
        /// HLC category.
        /// </summary>
        private static readonly ISet<string> DrawStyleRoles = new HashSet<string>
        {
            InternalOpenDrawStyleRole,
            InternalCloseDrawStyleRole,
            InternalHighDrawStyleRole,
            InternalLowDrawStyleRole
        };

        /// <summary>
        /// Raw enum values for the chart styles in this category.
        /// </summary>
        private static readonly ISet<DrawStyle> CompatibleDrawStyles = new HashSet<DrawStyle>
        {
#pragma warning disable SA1118
            (DrawStyle)22,
            (DrawStyle)23,
            (DrawStyle)52
#pragma warning restore SA1118
        };

        /// <summary>
        /// Gets a singleton instance of this category.  
        /// </summary>
        public static OpenHighLowCloseDrawStyleCategory Instance
        {
            get
            {
                return InternalInstance.Value;
            }
        }

        /// <summary>
        /// Private so Instance stays the only instance.
        /// </summary>
        private OpenHighLowCloseDrawStyleCategory()
        {
            // Nothing to do here besides prevent default initialization.
        }

        /// <summary>
        /// Gets the open draw style role.
        /// </summary>
        public string OpenDrawStyleRole
        {
            get { return InternalOpenDrawStyleRole; }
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
                return 4;
            }
        }

        /// <summary>
        /// Gets the type associated with this draw style category.
        /// </summary>
        public override string Type
        {
            get
            {
                return OpenHighLowCloseDrawStyle;
            }
        }

        /// <summary>
        /// Gets the set of roles associated with this draw style category.
        /// </summary>
        public override ISet<string> Roles
        {
            get
            {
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
                // Close is primary, as in the HLC category.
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
                // A copy, so the static set cannot be changed through this property.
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

            // The type check makes this cast non-null.
            return this.Equals(obj as OpenHighLowCloseDrawStyleCategory);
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
