/*
 * Holds an attribute's name, a value of type T and an AttributeType, all set once in the
 * constructor and never changed afterwards. Equality is by value over all three fields, and
 * GetHashCode mixes the same three fields, so two equal attributes always hash alike. The == and
 * != operators go through Object.Equals, which deals with null operands before it reaches the
 * overridden Equals.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    /// <summary>
    /// This is a basic class used to represent a (name, value) pair.
    /// </summary>
    /// <typeparam name="T">
    /// The type of the value.
    /// </typeparam>
    public sealed class Attribute<T> : IEquatable<Attribute<T>>
    {
        /// <summary>
        /// The name of the attribute.
        /// </summary>
        private readonly String _name;

        /// <summary>
        /// The value of the attribute.
        /// </summary>
        private readonly T _value;

        /// <summary>
        /// The type of the attribute.
        /// </summary>
        private readonly AttributeType _type;

        /// <summary>
        /// Gets the name.
        /// </summary>
        public String Name
        {
            get
            {
                return _name;
            }
        }

        /// <summary>
        /// Gets the value.
        /// </summary>
        public T Value
        {
            get
            {
                return _value;
            }
        }

        /// <summary>
        /// Gets the type of the attribute.
        /// </summary>
        public AttributeType Type
        {
            get
            {
                return _type;
            }
        }

        public Attribute(AttributeType type, String name, T value)
        {
            // The contracts require a non-empty name and a non-null value. GetHashCode calls
            // GetHashCode on both fields, so a null name or null value would make hashing throw.
            Contract.Requires(!string.IsNullOrEmpty(name));
            Contract.Requires(!object.ReferenceEquals(value, null));

            _type = type;
            _name = name;
            _value = value;
        }

        #region IEquatable<Attribute<T>> Members

        public Boolean Equals(Attribute<T> other)
        {
            if (object.ReferenceEquals(other, null))
            {
                return false;
            }
            if (object.ReferenceEquals(this, other))
            {
                return true;
            }
            // Names are compared ordinally and case-sensitively, so "Width" and "width" are
            // different attributes.
            if (!String.Equals(_name, other._name))
            {
                return false;
            }
            // The static Object.Equals accepts null on either side and otherwise uses T's own
            // Equals, so value types and strings compare by content.
            if (!Object.Equals(_value, other._value))
            {
                return false;
            }
            if (!_type.Equals(other._type))
            {
                return false;
            }
            return true;
        }

        #endregion

        public override string ToString()
        {
            // The type comes first in the text. For example, name "width" and value 5 give
            // "<type>: 'width' = '5'".
            String str = String.Format("{2}: '{0}' = '{1}'", Name, Value, Type);
            Contract.Ensures(Contract.Result<String>() != null);
            return str;
        }

        #region Object Members

        public override Boolean Equals(Object obj)
        {
            if (Object.ReferenceEquals(obj, null))
            {
                return false;
            }
            if (Object.ReferenceEquals(this, obj))
            {
                return true;
            }
            // The type test needs exactly Attribute<T>, so an Attribute<int> never equals an
            // Attribute<long>, even when name and value match.
            return (obj is Attribute<T>) && this.Equals((Attribute<T>)obj);
        }

        public override int GetHashCode()
        {
            int hashResult = _name.GetHashCode();
            // Multiplying by 397 before each XOR makes field order count, so swapping the name and
            // value hashes gives a different result. In the default unchecked context the product
            // wraps on overflow instead of throwing.
            hashResult = (hashResult * 397) ^ _value.GetHashCode();
            hashResult = (hashResult * 397) ^ _type.GetHashCode();
            return hashResult;
        }

        #endregion

        #region Comparison Operators

        public static Boolean operator ==(Attribute<T> left, Attribute<T> right)
        {
            // Two null references are equal, and a null reference never equals a non-null one.
            // Otherwise the result is left.Equals(right).
            return Object.Equals(left, right);
        }

        public static Boolean operator !=(Attribute<T> left, Attribute<T> right)
        {
            return !Object.Equals(left, right);
        }

        #endregion
    }
}
