using System;
using System.Diagnostics.Contracts;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Represents an axis group, both the built-in ones and custom user/analytic defined ones.
    /// </summary>
    public sealed class AxisGroup : IEquatable<AxisGroup>
    {
        /// <summary>
        /// The no-axis group.  Time-based groups required for all other axes are not present in this group.  This group is
        /// only allowed to exist if no other charts exist.
        /// </summary>
        [NotNull]
        public static readonly AxisGroup None = new AxisGroup("None");

        [NotNull]
        private readonly string _groupId;

        /// <summary>
        /// Gets the identifier that defines this group.
        /// </summary>
        [NotNull]
        public string GroupId 
        {
            get { return _groupId; }
        }

        public AxisGroup([NotNull] String groupId)
        {
            Contract.Requires(groupId != null);
            _groupId = groupId;
        }

        #region Equality operators and implementation

        public bool Equals(AxisGroup other)
        {
            if (null == other)
                return false;
            // Groups are equal when their ids match by ordinal, case-sensitive string comparison;
            // two instances with the same id are equal.
            return GroupId == other.GroupId;
        }

        public override bool Equals(Object obj)
        {
            // The as cast turns a non-AxisGroup argument into null, which then compares unequal.
            return Equals(obj as AxisGroup);
        }

        public override Int32 GetHashCode()
        {
            if (_groupId == null)
                return 0;
            return _groupId.GetHashCode();
        }

        public static bool operator ==(AxisGroup left, AxisGroup right)
        {
            return Object.Equals(left, right);
        }

        public static bool operator !=(AxisGroup left, AxisGroup right)
        {
            return !Object.Equals(left, right);
        }

        #endregion
    }
}
