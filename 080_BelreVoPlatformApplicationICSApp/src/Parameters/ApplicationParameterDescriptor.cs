/*
 * Immutable description of a parameter, made of an id, a scope and a display name, with equality
 * decided by the id alone.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public sealed class ApplicationParameterDescriptor : IEquatable<ApplicationParameterDescriptor>
    {
        private readonly string _id;
        private readonly ParameterScope _scope;
        private readonly string _name;

        public string Id
        {
            get
            {
                return _id;
            }
        }

        public ParameterScope Scope
        {
            get
            {
                return _scope;
            }
        }

        public string Name
        {
            get
            {
                return _name;
            }
        }

        public ApplicationParameterDescriptor(string id, ParameterScope scope, string name)
        {
            Contract.Requires(id != null);
            Contract.Requires(name != null);

            _id = id;
            _scope = scope;
            _name = name;
        }

        /// <summary>
        /// Scope and Name take no part. Descriptors ("a", Chart, "X") and ("a", Plot, "Y") compare
        /// equal and share a hash code, because GetHashCode also uses only Id.
        /// </summary>
        public bool Equals(ApplicationParameterDescriptor other)
        {
            return other != null &&
                Id == other.Id;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as ApplicationParameterDescriptor);
        }

        public override int GetHashCode()
        {
            return Id.GetHashCode();
        }

        /// <summary>
        /// Returns the display name, which ApplicationParameter.ToString and the warning in
        /// ApplyAsync both show.
        /// </summary>
        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return Name;
        }

        /// <summary>
        /// object.Equals treats two nulls as equal and one null as unequal, and otherwise calls the
        /// Equals override. The operators therefore agree with Equals and do not throw on null
        /// operands.
        /// </summary>
        public static bool operator ==(ApplicationParameterDescriptor lhs, ApplicationParameterDescriptor rhs)
        {
            return object.Equals(lhs, rhs);
        }

        public static bool operator !=(ApplicationParameterDescriptor lhs, ApplicationParameterDescriptor rhs)
        {
            return !object.Equals(lhs, rhs);
        }
    }
}
