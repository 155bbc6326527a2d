using System;

namespace BelreVo.Platform.Application.ICS.General.TradingRecord
{
    /// <summary>
    /// Holds and manages the Trading Record for a Ticker
    /// </summary>
    [Serializable]
    public class TradingRecord
    {
        private readonly string _ticker;
        /// <summary>
        /// Dates are kept as strings exactly as fetched; nothing here checks that they are really
        /// in YYYYMMDD form.
        /// </summary>
        private readonly string _dateOfFirstRecord;
        private readonly string _dateOfLastRecord;

        /// <summary>
        /// The parameterless constructor gives an all-empty record; every field is readonly, so a
        /// record cannot change after it is built.
        /// </summary>
        public TradingRecord() : this(string.Empty, string.Empty, string.Empty)
        {
        }

        public TradingRecord(string ticker, string dateOfFirstRecord, string dateOfLastRecord)
        {
            _ticker = ticker;
            _dateOfFirstRecord = dateOfFirstRecord;
            _dateOfLastRecord = dateOfLastRecord;
        }

        /// <summary>
        /// Ticker of trading record.
        /// </summary>
        public string Ticker
        {
            get { return _ticker; }
        }

        /// <summary>
        /// Start date of trading record in YYYYMMDD format.
        /// </summary>
        public string DateOfFirstRecord
        {
            get { return _dateOfFirstRecord; }
        }

        /// <summary>
        /// Last date of trading record in YYYYMMDD format.
        /// </summary>
        public string DateOfLastRecord
        {
            get { return _dateOfLastRecord; }
        }

        /// <summary>
        /// Gets the record of type ContextRelativeDateEnum in YYYYMMDD format.
        /// </summary>
        /// <param name="contextRelativeDateType">ContextRelativeDateEnum mapping to DateOfFirstRecord or DateOfLastRecord</param>
        /// <returns>Gets the record of type ContextRelativeDateEnum in YYYYMMDD format.</returns>
        public string GetRecord(ContextRelativeDateEnum contextRelativeDateType)
        {
            // Only the two trading-record members of the enum are valid here; any other value
            // throws ArgumentOutOfRangeException.
            switch (contextRelativeDateType)
            {
                case ContextRelativeDateEnum.FirstTradingRecord:
                    return DateOfFirstRecord;

                case ContextRelativeDateEnum.LastTradingRecord:
                    return DateOfLastRecord;

                default:
                    throw new ArgumentOutOfRangeException("contextRelativeDateType");
            }
        }


    }
}
