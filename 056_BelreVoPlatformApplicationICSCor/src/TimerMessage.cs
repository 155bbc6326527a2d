/*
 * Holds one timed entry: an id, an elapsed millisecond count, text and a slice id, all set once in
 * the constructor. Equality and hashing both use all four fields.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
    public class TimerMessage : IEquatable<TimerMessage>
    {
        public int Id { get; private set; }
        public long Milliseconds { get; private set; }
        public string Content { get; private set; }
        public int SliceId { get; private set; }

        public TimerMessage(int id, long milliseconds, string content, int sliceId)
        {
            Contract.Requires(content != null);

            Id = id;
            Milliseconds = milliseconds;
            Content = content;
            SliceId = sliceId;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            // Compares exact types, so an instance of a derived type is never equal to a
            // TimerMessage through this overload.
            if (obj.GetType() != typeof (TimerMessage))
                return false;

            return Equals((TimerMessage)obj);
        }

        public bool Equals(TimerMessage other)
        {
            if (other == null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            // Content is compared with string value equality, so two separately built messages
            // with the same text and numbers are equal.
            return (other.Id == Id &&
                   other.Milliseconds == Milliseconds &&
                   Equals(other.Content, Content) &&
                   other.SliceId == SliceId);
        }

        public override int GetHashCode()
        {
            // Combining the same four fields that Equals compares means equal messages always
            // produce equal hashes.
            return Id ^ Milliseconds.GetHashCode() ^ Content.GetHashCode() ^ SliceId;
        }
    }

}
