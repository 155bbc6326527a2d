/*
 * Stands in for a real-time message for one ticker, holding fixed state and answering field reads
 * with canned values. The constructor stores the ticker as the key and clears the error, stale and
 * closed flags. The initial, update, count and empty members keep their defaults. Reads go from
 * get through GetDefaultValue, which asks the fields-info wrapper for each field's name and type.
 */
namespace BelreVo.Platform.Application.ICS.Model.MockRealTime {
    using System;
    using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
    using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
    using BelreVo.Interop.EvdaRex;

    internal class MockRTMessage : IRT_Message {

        /// <summary>
        /// Set once in the constructor; every get call consults it to turn a field id into a name
        /// and a type.
        /// </summary>
        private readonly FidsInfoServiceWrapper _fieldsInfo;

        public MockRTMessage(string ticker, FidsInfoServiceWrapper fieldsInfo) {
            this.closed = false;
            this.complete = false;
            this.errno = 0;
            this.error = false;
            this.error_description = string.Empty;
            this.key = ticker;
            this.permissions = string.Empty;
            this.stale = false;
            this.stale_reason = string.Empty;

            this._fieldsInfo = fieldsInfo;
        }

        public string key { get; private set; }

        public string permissions { get; private set; }

        public string stale_reason { get; private set; }

        public string error_description { get; private set; }

        public rt_errno errno { get; private set; }

        public bool initial { get; private set; }

        public bool update { get; private set; }

        public bool stale { get; private set; }

        public bool error { get; private set; }

        public bool closed { get; private set; }

        public bool complete { get; private set; }

        public int count { get; private set; }

        public bool empty { get; private set; }

        /// <summary>
        /// The value comes only from the field's name and type, never from stored data, so two
        /// messages return the same values except for the clock-based types.
        /// </summary>
        public string get(int fid) {
            return GetDefaultValue(fid);
        }

        public string get_by_idx(int idx, out int fid) {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Reports every field id as present, so callers that check exists before get always go on
        /// to get.
        /// </summary>
        public bool exists(int fid) {
            return true;
        }

        public string to_string() {
            throw new NotSupportedException();
        }

        private string GetDefaultValue(int fid) {

            // The name check runs before the type switch, so PRICE_CURRENCY yields "USD" whatever
            // its field type.
            if (_fieldsInfo.GetFieldName((FIDS)fid) == "PRICE_CURRENCY") {
                return "USD";
            }

            var fieldType = _fieldsInfo.GetFieldType((FIDS)fid);
            switch (fieldType) {
                case FieldType.RT_NullType: return string.Empty;
                case FieldType.RT_CharType: return "X";
                case FieldType.RT_StringType: return "default string";
                case FieldType.RT_IntegerType: return "12";
                case FieldType.RT_PriceType: return "224.422";
                case FieldType.RT_DecimalType: return "11.11";
                // A date-typed field gives null, unlike the null type's empty string.
                case FieldType.RT_DateType: return null;
                case FieldType.RT_TimeType: return "0";
                case FieldType.DateTime: return DateTime.UtcNow.ToyyyyMMdd();
                case FieldType.Error: return DateTime.UtcNow.ToHHmmssfff();
                default: throw new ArgumentOutOfRangeException("type");
            }
        }
    }
}
