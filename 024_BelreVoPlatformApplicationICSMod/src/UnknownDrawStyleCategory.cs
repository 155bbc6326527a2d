namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using BelreVo.Interop.WelleDor;

    /// <summary>
    /// Unknown draw style category.
    /// </summary>
    public sealed class UnknownDrawStyleCategory : IDrawStyleCategory, IEquatable<IDrawStyleCategory>
    {
        /// <summary>
        /// Type string persisted in style info.
        /// </summary>
        private const string UnknownDrawStyle = "UNKNOWN";

        private static readonly Lazy<UnknownDrawStyleCategory> InternalInstance = new Lazy<UnknownDrawStyleCategory>(() => new UnknownDrawStyleCategory());
        
        private UnknownDrawStyleCategory()
        {
            // Nothing to do here.
        }

        /// <summary>
        /// Gets a singleton instance of this category.  
        /// </summary>
        public static UnknownDrawStyleCategory Instance
        {
            get
            {
                return InternalInstance.Value;
            }
        }

        /// <summary>
        /// Gets a primary Y dimension role Role containing it associated underlying data.
        /// </summary>
        public string PrimaryYDimensionRole
        {
            // Roles in this category are numeric strings instead of names, and Roles returns an
            // empty set. PrimaryRole returns this value.
            get { return "2"; }
        }

        /// <summary>
        /// Gets the label role. This role will contain X data.
        /// </summary>
        public string LabelRole
        {
            get { return "0"; }
        }

        /// <summary>
        /// Gets the color role. This role will contain color data.
        /// </summary>
        public string ColorRole
        {
            get { return "4"; }
        }

        /// <summary>
        /// Gets the Absolute Color role. This role will contain absolute color data.
        /// </summary>
        public string AbsoluteColorRole
        {
            // The four color roles below share this one placeholder string, so they cannot be told
            // apart by role.
            get { return "UNDEFINED_COLOR_ROLE"; }
        }

        /// <summary>
        /// Gets the AlternatingDaysColor role. This role will contain alternating day color data.
        /// </summary>
        public string AlternatingDaysColorRole
        {
            get { return "UNDEFINED_COLOR_ROLE"; }
        }

        /// <summary>
        /// Gets the OffHourColor role. This role will contain off hour color data.
        /// </summary>
        public string OffHourColorRole
        {
            get { return "UNDEFINED_COLOR_ROLE"; }
        }

        /// <summary>
        /// Gets the ActualEstimatesColor role. This role will contain actual estimates color data.
        /// </summary>
        public string ActualEstimatesColorRole
        {
            get { return "UNDEFINED_COLOR_ROLE"; }
        }

        /// <summary>
        /// Gets a high Y dimension role Role containing it associated underlying data.
        /// </summary>
        public string HighYDimensionRoleFromPriceUpgrade
        {
            // Dotted roles extend the primary "2": high, low and open are 2.0, 2.1 and 2.2.
            get { return "2.0"; }
        }
        
        /// <summary>
        /// Gets a low Y dimension role Role containing it associated underlying data
        /// </summary>
        public string LowYDimensionRoleFromPriceUpgrade
        {
            get { return "2.1"; }
        }

        /// <summary>
        /// Gets a open Y dimension role Role containing it associated underlying data
        /// </summary>
        public string OpenYDimensionRoleFromPriceUpgrade
        {
            get { return "2.2"; }
        }

        /// <summary>
        /// Gets the number of YDimensions that are used for this draw style category.
        /// </summary>
        public int YDimensions
        {
            get
            {
                // int.MaxValue acts as "no fixed count"; any code that sums or allocates by
                // YDimensions must allow for it.
                return int.MaxValue;
            }
        }

        /// <summary>
        /// Gets the type associated with this draw style category.
        /// </summary>
        public string Type
        {
            get
            {
                return UnknownDrawStyle;
            }
        }

        /// <summary>
        /// Gets the set of roles associated with this draw style category.
        /// </summary>
        public ISet<string> Roles
        {
            get
            {
                // Empty; this category names its roles through the properties above.
                return new HashSet<string>();
            }
        }

        /// <summary>
        /// Gets the primary role associated with this draw style category.
        /// </summary>
        public string PrimaryRole
        {
            get
            {
                return this.PrimaryYDimensionRole;
            }
        }

        /// <summary>
        /// Gets the set of ICS_Chart FDS Draw Styles that are compatible with this type.  
        /// This collection can be any length greater than or equal to 1.
        /// </summary>
        public ISet<DrawStyle> CompatibleFdsChartDrawStyles
        {
            get
            {
                // Every named enum value fits, so each chart style is compatible with unknown.
                return new HashSet<DrawStyle>(from object value in Enum.GetValues(typeof(DrawStyle)) select (DrawStyle)value);
            }
        }

        /// <summary>
        /// Determines if this draw style category is equal to another draw style category.
        /// </summary>
        /// <param name="other">The other draw style category.</param>
        /// <returns>Returns true if they are equal and false otherwise.</returns>
        public bool Equals(IDrawStyleCategory other)
        {
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (this.GetType() != other.GetType())
            {
                return false;
            }

            // Compares contents, so any two instances of this type are equal; the singleton makes
            // that the usual case anyway.
            return this.CompatibleFdsChartDrawStyles.SetEquals(other.CompatibleFdsChartDrawStyles) &&
                this.PrimaryRole.Equals(other.PrimaryRole, StringComparison.Ordinal) &&
                this.Roles.SetEquals(other.Roles) &&
                this.Type.Equals(other.Type, StringComparison.Ordinal) &&
                this.YDimensions == other.YDimensions;
        }
        
        #region Overrides

        /// <summary>
        /// True if this <see cref="UnknownDrawStyleCategory"/> has been determined to contain identical data to 
        /// the other <paramref name="obj"/> or if both are null.
        /// </summary>
        /// <param name="obj">An object to compare to.</param>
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

            if (this.GetType() != obj.GetType())
            {
                return false;
            }

            // The type check above makes this cast non-null.
            return this.Equals(obj as UnknownDrawStyleCategory);
        }

        /// <summary>
        /// Gets the hash code representing this object.
        /// </summary>
        /// <returns>The hash code of this object based on type of this object.</returns>
        public override int GetHashCode()
        {
            var objectType = this.GetType();
            // Hashes by type to agree with Equals, which treats all instances as equal.
            return objectType.GetHashCode();
        }
        #endregion Overrides
    }
}
