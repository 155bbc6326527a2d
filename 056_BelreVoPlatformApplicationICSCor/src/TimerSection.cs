/*
 * Groups the timer messages recorded under one token and derives the section's time span from
 * them. StartTime and EndTime enumerate Messages again on every read. Equality compares the token,
 * the span and the message set.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Core
{
    public class TimerSection : IEquatable<TimerSection>
    {
        public string Token { get; private set; }
        public IEnumerable<TimerMessage> Messages { get; private set; }

        public TimerSection(string token, IEnumerable<TimerMessage> messages)
        {
            Contract.Requires(!String.IsNullOrWhiteSpace(token));
            Contract.Requires(messages != null);

            Token = token;
            Messages = messages;
        }

        /// <summary>
        /// Min and Max throw on an empty Messages sequence, so these properties, GetHashCode and
        /// Equals all need at least one message.
        /// </summary>
        public long StartTime { get { return Messages.Min(message => message.Milliseconds); } }
        public long EndTime { get { return Messages.Max(message => message.Milliseconds); } }

        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            if (GetType() != obj.GetType())
                return false;

            return Equals(obj as TimerSection);
        }

        public override int GetHashCode()
        {
            return StartTime.GetHashCode() ^
                    EndTime.GetHashCode() ^
                    Token.GetHashCode();
        }

        public bool Equals(TimerSection other)
        {
            if (other == null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            // The cheap field checks run first; the set comparison, which builds a HashSet, runs
            // only if they all match.
            return StartTime == other.StartTime &&
                    EndTime == other.EndTime &&
                    Token.Equals(other.Token, StringComparison.Ordinal) &&
                    CheckMessageEnumerableEquality(Messages, other.Messages);
        }

        /// <summary>
        /// Compares contents as sets, ignoring order. Left goes into a hash set, every item of
        /// right must be in it, and then the set size must equal the number of right items.
        /// Example: left a,b with right b,a passes (2 equals 2), while right a alone fails (2
        /// against 1).
        /// </summary>
        private static bool CheckMessageEnumerableEquality(IEnumerable<TimerMessage> left, IEnumerable<TimerMessage> right)
        {
            var hashSet = new HashSet<TimerMessage>(left);
            var counter = 0;

            foreach (var timerMessage in right)
            {
                if (!hashSet.Contains(timerMessage))
                    return false;

                counter++;
            }

            return hashSet.Count == counter;
        }
    }

}
