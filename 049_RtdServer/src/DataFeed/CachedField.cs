using System;
using System.Globalization;
using BelreVo.Interop.EvdaRex;
using BelreVo.Utilities.Atlas;

namespace RtdServer.DataFeed
{
    /// <summary>
    ///   Wrapper around RT messages that stores a "Cached" value, e.g. a value that stays the same or every update, if the
    ///   field is missing.
    ///   This is useful for always keeping up to date supplementary information, such as the GMT offset of an item.
    /// </summary>
    /// <typeparam name = "T">Type of data the field should contain</typeparam>
    internal class CachedField<T>
    {
        /// <summary>
        /// Matches the TryParse shape, so Parser and RtTimeHelper methods can be passed directly as
        /// the parse function.
        /// </summary>
        public delegate bool Parse<TOutput>(string input, out TOutput output);

        private readonly FIDS _field;
        private readonly Parse<T> _parse;

        public CachedField(FIDS field, Parse<T> parse)
        {
            // Starts as WaitingForData so readers can tell "no message yet" apart from a parse
            // failure.
            Value = new TopicValue<T>(TopicErrorType.WaitingForData);
            _field = field;
            _parse = parse;
        }

        public TopicValue<T> Value { get; private set; }

        public void ProcessMessage(IRT_Message msg)
        {
            // A missing field is only an error on the initial message; later updates may omit
            // unchanged fields and the last value is kept.
            if (!msg.exists((int)_field))
            {
                if (!msg.initial)
                    return;
                // The value is set before throwing so it reads RealTimeFieldMissing even though
                // the caller aborts the update.
                Value = new TopicValue<T>(TopicErrorType.RealTimeFieldMissing);
                throw new RealTimeFieldMissingException((int)_field, null);
            }

            try
            {
                T output;
                bool result = _parse(msg.get((int)_field), out output);
                // A failed parse replaces any earlier good value with Generic rather than keeping
                // it.
                Value = result
                            ? new TopicValue<T>(output)
                            : new TopicValue<T>(TopicErrorType.Generic);
            }
            catch (Exception ex)
            {
                Log.Error(string.Format(CultureInfo.InvariantCulture, "Error updating cached field {0}", _field), ex);
                Value = new TopicValue<T>(TopicErrorType.Generic);
            }
        }
    }
}
