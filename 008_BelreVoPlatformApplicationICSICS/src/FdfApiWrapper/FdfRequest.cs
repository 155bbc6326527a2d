/*
 * This is a value key for one feed subscription, compared by ticker and snapshot flag so it can
 * key dictionaries.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper
{
    /// <summary>
    /// Key of one feed subscription: requests for the same ticker and snapshot flag share it.
    /// </summary>
    public sealed class FdfRequest : IEquatable<FdfRequest>
    {
        public string Ticker { get; }

        public bool IsSnapshot { get; }

        public FdfRequest(string ticker, bool isSnapshot)
        {
            Contract.Requires(ticker != null);

            Ticker = ticker;
            IsSnapshot = isSnapshot;
        }

        public bool Equals(FdfRequest other)
        {
            // The ticker comparison is ordinal and case-sensitive, so "abc" and "ABC" are
            // different requests.
            return other != null && Ticker == other.Ticker && IsSnapshot == other.IsSnapshot;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as FdfRequest);
        }

        public override int GetHashCode()
        {
            // For example, a ticker hash of 10 gives 20 for a live request and 21 for a snapshot.
            // The multiplication wraps on overflow in the default unchecked context.
            return Ticker.GetHashCode() * 2 + (IsSnapshot ? 1 : 0);
        }
    }
}
