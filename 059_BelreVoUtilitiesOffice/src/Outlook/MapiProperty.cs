using System;
using System.Linq;
using System.Text;

namespace BelreVo.Utilities.Office.Outlook
{
    /// <summary>
    /// Maintains constant prefixes and definitions to create custom MAPI properties 
    /// that can be used with either Microsoft Exchange (Exchange) or Microsoft Outlook.
    /// 
    /// source: https://msdn.microsoft.com/en-us/library/office/hh804823.aspx
    /// </summary>
    class MapiProperty
    {
        #region Constants
        /// <summary>
        /// Predefined tag prefix for the GetPropertyTagName method.
        /// </summary>
        private const String PropTagPrefix = "http://schemas.microsoft.com/mapi/proptag/";

        /// <summary>
        /// Predefined ID prefix for the GetPropertyIdName method.
        /// </summary>
        private const String PropIdPrefix = "http://schemas.microsoft.com/mapi/id/";

        /// <summary>
        /// Constant for the canonical Appointment PropertySet identifier.
        /// </summary>
        public const String PsetIdAppointment = "{00062002-0000-0000-C000-000000000046}";

        /// <summary>
        /// Constant for a Long property type.
        /// </summary>
        public const int PropTypeLong = 3;

        /// <summary>
        /// Constant for a String8 property type.
        /// </summary>
        public const int PropTypeString8 = 30;

        /// <summary>
        /// Constant for a Unicode property type.
        /// </summary>
        public const int PropTypeUnicode = 31;

        /// <summary>
        /// Constant for a Binary property type.
        /// </summary>
        public const int PropTypeBinary = 0x0102;

        /// <summary>
        /// Constant for a Boolean property type.
        /// </summary>
        public const int PropTypeBoolean = 11;

        /// <summary>
        /// Constant for a Systime (FILETIME) property type.
        /// </summary>
        public const int PropTypeSystime = 0x0040;
        #endregion

        #region Utility Methods
        /// <summary>
        /// Constructs a MAPI property name using a tag prefix and a 
        /// property tag value. Use for remote Exchange accounts only.
        /// </summary>
        /// <param name="propId">The valid, externally defined property ID. Only the last 2 bytes are used.</param>
        /// <param name="propType">The externally defined data type of the property. Only the last 2 bytes are used.</param>
        /// <returns>The canonical property name.</returns>
        /// <example><code>
        /// GetPropertyTagName(mapiPropertyTagValue, MapiProperty.PropTypeUnicode);
        /// </code></example>
        public static String GetPropertyTagName(int propId, int propType)
        {
            // Produces prefix plus an eight-digit hex tag, e.g. propId 0x8503 with PropTypeBoolean
            // 11 gives "...proptag/0x8503000B".
            StringBuilder propName = new StringBuilder(PropTagPrefix);
            // The ID fills the high 16 bits and the type the low 16; each is masked so
            // out-of-range input cannot spill into the other half. An ID of 0x8000 or more makes
            // the shifted int negative, but X8 still prints its two's-complement bits, e.g.
            // 0x8503000B.
            int hexValue = ((propId & 0xFFFF) << 16) + (propType & 0xFFFF);

            propName.Append(String.Format("0x{0:X8}", hexValue));

            return (propName.ToString());
        }

        /// <summary>
        /// Constructs a MAPI property name using an ID prefix and
        /// a property tag value. Use for remote Exchange accounts only.
        /// </summary>
        /// <param name="propSet">The MAPI property set identifier.</param>
        /// <param name="propId">The valid, externally defined property ID. Only the last 2 bytes are used.</param> 
        /// <param name="propType">The externally defined data type of the property. Only the last 2 bytes are used.</param>
        /// <returns>The canonical property name.</returns>
        /// <example><code>
        /// GetPropertyIdName(propertySetId, mapiPropertyTagValue, MapiProperty.PropTypeUnicode);
        /// GetPropertyIdName(MapiProperty.PsetIdAppointment, MapiAppointmentProperty.New, MapiProperty.PropTypeBoolean);
        /// </code></example>
        public static String GetPropertyIdName(String propSet, int propId, int propType)
        {
            // Result is prefix, property set, '/', then the hex tag, e.g. PsetIdAppointment with
            // propId 0x8503 and type 11 ends in
            // "{00062002-0000-0000-C000-000000000046}/0x8503000B".
            StringBuilder propName = new StringBuilder(PropIdPrefix);

            // The set identifier is appended verbatim, so its braces and case must already match
            // the expected form.
            propName.Append(propSet);
            propName.Append('/');

            // Same packing as GetPropertyTagName: masked ID in the high half, masked type in the
            // low half, always eight uppercase hex digits.
            int hexValue = ((propId & 0xFFFF) << 16) + (propType & 0xFFFF);
            propName.Append(String.Format("0x{0:X8}", hexValue));
            return (propName.ToString());
        }
        #endregion
    }
}
