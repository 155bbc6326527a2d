namespace BelreVo.Platform.Application.ICS.Model
{
    using System;
    using System.Diagnostics.Contracts;
    using BelreVo.Interop.WelleDor;

    /// <summary>
    /// The ICS draw style.
    /// </summary>
    public sealed class IcsDrawStyle : IEquatable<IcsDrawStyle>
    {
        private readonly IDrawStyleCategory _drawStyleCategory;
        private readonly DrawStyle _fdsChartDrawStyle;

        /// <summary>
        /// Initializes a new instance of the <see cref="IcsDrawStyle"/> class.
        /// </summary>
        /// <param name="drawStyleCategory">The draw style category.</param>
        /// <param name="fdsChartDrawStyle">The fds-chart draw style.</param>
        public IcsDrawStyle(IDrawStyleCategory drawStyleCategory, DrawStyle fdsChartDrawStyle)
        {
            // Null is rejected because ToString, GetHashCode and GetSerializationObject all
            // dereference the category.
            Contract.Requires(drawStyleCategory != null);
            this._drawStyleCategory = drawStyleCategory;
            this._fdsChartDrawStyle = fdsChartDrawStyle;
        }

        /// <summary>
        /// Gets the draw style category. 
        /// </summary>
        public IDrawStyleCategory DrawStyleCategory
        {
            get { return this._drawStyleCategory; }
        }

        /// <summary>
        /// Gets the fds-chart draw style.
        /// </summary>
        public DrawStyle FdsChartDrawStyle
        {
            get { return this._fdsChartDrawStyle; }
        }

        /// <summary>
        /// Gets the serialization object.
        /// </summary>
        /// <returns>The <see cref="IcsDrawStyleInfo"/>.</returns>
        public IcsDrawStyleInfo GetSerializationObject()
        {
            // Only the category's Type string is stored; CreateIcsDrawStyleFromInfo maps it back
            // to a category.
            return new IcsDrawStyleInfo
            {
                DrawStyle = this.FdsChartDrawStyle,
                DrawStyleCategory = this.DrawStyleCategory.Type,
            };
        }

        /// <summary>
        /// Determines if this draw style ICS model object is equal to another draw style ICS model object.
        /// </summary>
        /// <param name="other">The other draw style ICS model object.</param>
        /// <returns>Returns true if they are equal and false otherwise.</returns>
        public bool Equals(IcsDrawStyle other)
        {
            if (other == null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            if (GetType() != other.GetType())
            {
                return false;
            }

            // Two styles are equal only when both the category and the chart style match, so one
            // chart style under the line category differs from the same style under unknown.
            return object.Equals(this.DrawStyleCategory, other.DrawStyleCategory) &&
                   object.Equals(this.FdsChartDrawStyle, other.FdsChartDrawStyle);
        }

        /// <summary>
        /// True if this <see cref="IcsDrawStyle"/> has been determined to contain identical data to the other <paramref name="obj"/> or if both are null.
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

            return this.Equals(obj as IcsDrawStyle);
        }

        /// <summary>
        /// Gets the hash code representing this object.
        /// </summary>
        /// <returns>The hash code of this object based on its draw style category and fds-chart draw style.</returns>
        public override int GetHashCode()
        {
            // XOR of the two parts, matching the two fields Equals compares.
            return this.DrawStyleCategory.GetHashCode() ^ this.FdsChartDrawStyle.GetHashCode();
        }

        /// <summary>
        /// A string representation of this class.
        /// </summary>
        /// <returns>A string representation of this class.</returns>
        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            // Shows both the enum name and its integer, since a value outside the enum prints only
            // as a number.
            var stringRep = string.Format("{0} - Dimensions: {1} - FDS-Chart Enum: {2} / Int Value: {3}", this.DrawStyleCategory.Type, this.DrawStyleCategory.YDimensions, this.FdsChartDrawStyle, this.GetFdsChartDrawStyleCastedToIntToString());
            return stringRep;
        }

        /// <summary>
        /// Gets the fds-chart draw style casted to an integer to string.
        /// </summary>
        /// <returns>the fds-chart draw style casted to an integer to string.</returns>
        public string GetFdsChartDrawStyleCastedToIntToString()
        {
            // "D" gives plain decimal digits, with a minus sign for negative values.
            return ((int)this.FdsChartDrawStyle).ToString("D");
        }
        
        /// <summary>
        /// Create an IcsDrawStyle from an IcsDrawStyleInfo.
        /// </summary>
        /// <param name="info">The info.</param>
        /// <returns>An <see cref="IcsDrawStyle"/> or null if it could not be created.</returns>
        public static IcsDrawStyle CreateIcsDrawStyleFromInfo(IcsDrawStyleInfo info)
        {
            Contract.Requires(info != null);
            IDrawStyleCategory drawStyleCategory;
            // Returns null rather than throwing when the saved category string is not recognised,
            // so callers must check.
            return DrawStyleCategoryHelper.TryParseDrawStyleCategory(info.DrawStyleCategory, out drawStyleCategory) ? 
                new IcsDrawStyle(drawStyleCategory, info.DrawStyle) : 
                null;
        }
    }
}
