namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    using System;
    using BelreVo.Platform.Application.ICS.General;
    using BelreVo.Platform.Application.ICS.Model.Serialization;
    using Newtonsoft.Json;

    /// <summary>
    /// Contains the DataType classification for axis X and Y
    /// </summary>
    [JsonObject(MemberSerialization.OptIn), JsonConverter(typeof(DataTypesJsonConverter))]
    public sealed class DataTypes : IEquatable<DataTypes>
    {
        /// <summary>
        /// Data type for X axis
        /// </summary>
        public readonly DataType X;

        /// <summary>
        /// Data type for Y axis
        /// </summary>
        public readonly DataType Y;

        /// <summary>
        /// Initializes a new instance of the <see cref="DataTypes" /> class.
        /// </summary>
        /// <param name="x">x axis data type</param>
        /// <param name="y">y axis data type</param>
        public DataTypes(DataType x, DataType y)
        {
            // Both axes are fixed at construction; the JsonConverter on the class controls how
            // they are serialized.
            X = x;
            Y = y;
        }


        /// <summary>
        /// Redefintion of equals to operate in the same way as <see cref="Equals(DataTypes)"/>.
        /// </summary>
        /// <param name="obj">obj to attempt comparison</param>
        /// <returns>equality by comparison </returns>
        public override bool Equals(Object obj)
        {
            return this.Equals(obj as DataTypes);
        }

        /// <summary>
        /// Equals comparison
        /// </summary>
        /// <param name="other">type to compare with</param>
        /// <returns>true if equals.</returns>
        public bool Equals(DataTypes other)
        {
            // The cast selects the overloaded ==, which uses Object.Equals, so a null other gives
            // false without dereferencing it.
            if (other == (DataTypes)null)
            {
                return false;
            }
            return   this.X == other.X 
                  && this.Y == other.Y;
        }

        /// <summary>
        /// Generates a hash code for the type, such that if the values are id enumeration object
        /// are the same, so is the hashcode.
        /// </summary>
        /// <returns>hashcode</returns>
        public override int GetHashCode()
        {
            // For example, if the X hash is 2 and the Y hash is 3, the result is (2*17)^3 = 34^3 =
            // 33. The multiply keeps swapped axes from always hashing the same.
            return this.X.GetHashCode() * 17 ^ this.Y.GetHashCode();
        }

        /// <summary>
        /// Is equatable, redefines equals defintion.
        /// </summary>
        /// <param name="lhs">left hand side.</param>
        /// <param name="rhs">right hand side.</param>
        /// <returns>true if equal.</returns>
        public static bool operator ==(DataTypes lhs, DataTypes rhs)
        {
            // Null on both sides is equal; null on one side is not. Other cases go to
            // Equals(DataTypes), which compares X and Y.
            return Object.Equals(lhs, rhs);
        }

        /// <summary>
        /// Is operator equitable.
        /// </summary>
        /// <param name="lhs">left hand side.</param>
        /// <param name="rhs">right hand side.</param>
        /// <returns>true is not equals.</returns>
        public static bool operator !=(DataTypes lhs, DataTypes rhs)
        {
            return !Object.Equals(lhs, rhs);
        }
    }
}
