/*
 * Pairs a timestamp result with a field-value result and lets callers read and set the
 * CreatedNewBin flag on both halves at once. All three constructors end in the one taking two
 * ResultData values, and equality and hashing use both halves, so two pairs match only when
 * timestamp and field data both match.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    internal class DateTimeFieldDataPair : IEquatable<DateTimeFieldDataPair>
    {
        private ResultData<DateTime> _dateTime;
        public ResultData<DateTime> DateTime
        {
            get { return _dateTime; }
        }

        private ResultData _fieldData;
        public ResultData FieldData
        {
            get { return _fieldData; }
        }

        /// <summary>
        /// Wraps the raw timestamp and value with Create(..., false, false), then chains through
        /// the full constructor below, so every path shares its null check.
        /// </summary>
        [Obsolete("Do not use this, only around for the 158 uts spots it's called. Im super serious about this just wrap your params in ResultDatas")]
        public DateTimeFieldDataPair(DateTime dt, object fieldData) : this(ResultData<DateTime>.Create(dt, false, false), ResultData.Create(fieldData, false, false))
        {
        }

        [Obsolete("Do not use this, only around for the 158 uts spots it's called. Im super serious about this just wrap your params in ResultDatas")]
        public DateTimeFieldDataPair(ResultData<DateTime> dt, object fieldData) : this(dt, ResultData.Create(fieldData, false, false))
        {
        }

        /// <summary>
        /// Only fieldData carries a non-null contract.
        /// </summary>
        public DateTimeFieldDataPair(ResultData<DateTime> dt, ResultData fieldData)
        {
            Contract.Requires(null != fieldData);
            this._fieldData = fieldData;
            this._dateTime = dt;
        }

        /// <summary>
        /// True only when both halves report a new bin; one false half makes the whole pair false.
        /// </summary>
        public bool GetCreatedNewBin()
        {
            return this._dateTime.CreatedNewBin && this._fieldData.CreatedNewBin;
        }

        /// <summary>
        /// Reassigns both fields with the values returned by With, passing the same flag to each
        /// half.
        /// </summary>
        public void SetCreatedNewBin(bool didCreateNewBin)
        {
            this._dateTime = this._dateTime.With(createdNewBin: didCreateNewBin);
            this._fieldData = this._fieldData.With(createdNewBin: didCreateNewBin);
        }

        public bool Equals(DateTimeFieldDataPair other)
        {
            if (other == null)
            {
                return false;
            }
            return this.DateTime.Equals(other.DateTime) && this.FieldData.Equals(other.FieldData);
        }

        public override bool Equals(System.Object obj)
        {
            if (obj == null)
            {
                return false;
            }
            // A non-null object of another type becomes null through the as cast and so compares
            // unequal.
            return this.Equals(obj as DateTimeFieldDataPair);
        }

        public override int GetHashCode()
        {
            return this.DateTime.GetHashCode() ^ this.FieldData.GetHashCode();
        }
    }
}
