using System;
using System.Diagnostics.Contracts;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Base class for <see cref="ExplicitFontColor"/> and <see cref="AutomaticFontColor"/>
    /// </summary>
    public abstract class FontColor : IEquatable<FontColor>
    {
        private readonly Color _color;
        private readonly bool _isAutomatic;

        /// <summary>
        /// Gets the color.
        /// </summary>
        public Color Color
        {
            get { return _color; }
        }

        /// <summary>
        /// Determines if a color is automatic.
        /// </summary>
        /// 
        /// <returns>
        /// Returns true if the color is automatic.
        /// </returns>
        public bool IsAutomatic
        {
            get { return _isAutomatic; }
        }

        /// <summary>
        /// Ctor.
        /// </summary>
        /// <param name="color">The color to use if it's a explicit color.</param>
        /// <param name="isAutomatic">True for an automatic color, false for an explicit color</param>
        protected FontColor(Color color, bool isAutomatic)
        {
            _color = color;
            _isAutomatic = isAutomatic;
        }

        /// <summary>
        /// Creates an automatic color.
        /// </summary>
        /// <returns>Returns an automatic color.</returns>
        public static FontColor CreateAutomaticColor()
        {
            return new AutomaticFontColor();
        }

        /// <summary>
        /// Creates an explicit color.
        /// </summary>
        /// <param name="color">The explicit color to use</param>
        /// <returns>Returns a new explicit color.</returns>
        public static FontColor CreateExplicitColor(Color color)
        {
            return new ExplicitFontColor(color);
        }

        /// <summary>
        /// Determines whether the object is equal to this <see cref="FontColor"/>.
        /// </summary>
        /// <param name="obj">Object</param>
        /// <returns>Returns true if the object is equal.</returns>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Matching runtime types are required, so Automatic and Explicit instances are never
            // equal even before their fields are compared.
            if (obj.GetType() != this.GetType()) return false;
            return Equals((FontColor)obj);
        }

        /// <summary>
        /// Gets the hashcode.
        /// </summary>
        /// <returns>
        /// Returns a hashcode for the <see cref="FontColor"/>.
        /// </returns>
        public override int GetHashCode()
        {
            // Multiplying by 397 spreads the colour bits before the flag is mixed in. The hash is
            // consistent with Equals, since both use the same two fields.
            return (_color.GetHashCode() * 397) ^ _isAutomatic.GetHashCode();
        }

        /// <summary>
        /// Determines whether the object is equal to this <see cref="FontColor"/>.
        /// </summary>
        /// <param name="other">Another Chart Color</param>
        /// <returns>Returns true if the object is equal.</returns>
        public bool Equals(FontColor other)
        {
            if (ReferenceEquals(null, other)) return false;
            if (ReferenceEquals(this, other)) return true;
            return _color.Equals(other._color) && _isAutomatic.Equals(other._isAutomatic);
        }

        /// <summary>
        /// Determines whether the object is equal to this <see cref="FontColor"/>. 
        /// </summary>
        /// <param name="left">Left side</param>
        /// <param name="right">Right Side</param>
        /// <returns>
        /// Returns true if the object is equal to the right side of the expression.
        /// </returns>
        public static bool operator ==(FontColor left, FontColor right)
        {
            // This calls the static object.Equals, which handles null on either side before
            // dispatching to the instance Equals.
            return Equals(left, right);
        }

        /// <summary>
        /// Determines whether the object is not equal to this <see cref="FontColor"/>. 
        /// </summary>
        /// <param name="left">Left side</param>
        /// <param name="right">Right Side</param>
        /// <returns>
        /// Returns true if the object is not equal to the right side.
        /// </returns>
        public static bool operator !=(FontColor left, FontColor right)
        {
            return !Equals(left, right);
        }

        /// <summary>
        /// Returns a textual representation of this object
        /// </summary>
        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            // Automatic colours print as "Auto" because their stored colour is only a placeholder.
            return IsAutomatic ? "Auto" : _color.ToString();
        }
    }

    /// <summary>
    /// Represents a automatic color.
    /// </summary>
    public sealed class AutomaticFontColor : FontColor
    {
        /// <summary>
        /// Ctor
        /// </summary>
        public AutomaticFontColor() : base(Colors.Black, isAutomatic: true)
        {
        }
    }

    /// <summary>
    /// Represents one explict color of an indetermintate number of Explicit Colors.
    /// </summary>
    public sealed class ExplicitFontColor : FontColor
    {
        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="color">The explicit color to use.</param>
        public ExplicitFontColor(Color color) : base(color, isAutomatic: false)
        {
        }
    }
}
