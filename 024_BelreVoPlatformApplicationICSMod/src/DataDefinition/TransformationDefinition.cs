/*
 * Describes a transformation by id and string arguments, with optional technical parameters. The
 * constructor parses the BackwardPeriod argument once into Args, so Args reflects the arguments as
 * they were at construction. Equality and hashing use the id and the argument pairs in any order
 * and leave technical parameters out. With builds modified copies.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using BelreVo.Platform.Application.ICS.Core.Serialization.Json;
using BelreVo.Platform.Application.ICS.Utilities;

using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    [JsonObject(MemberSerialization.OptIn)]
    public class TransformationDefinition : IEquatable<TransformationDefinition>
    {
        [JsonProperty("Id")]
        public readonly string Id;

        [JsonProperty("Arguments")]
        [JsonConverter(typeof(DictionaryAsArrayConverter<string, string>))]
        private readonly IDictionary<string, string> _arguments;

        /// <summary>
        /// Technical parameters needed in order to display this calculated series' values.
        /// For example, a formatting technical parameter might denote decimal places.
        /// </summary>
        public TechnicalParametersDefinition TechnicalParameters;

        /// <summary>
        /// Transformation arguments.
        /// </summary>
        public TransformationArguments Args { get; private set; }

        public IEnumerable<KeyValuePair<string, string>> Arguments
        {
            get{ return _arguments; }
        }

        public class TransformationArguments
        {
            public const string BackwardPeriodKey = "BackwardPeriod";

            /// <summary>
            /// Sum of the numeric parts of the BackwardPeriod argument, or 0 when that argument is
            /// missing.
            /// </summary>
            public int BackwardPeriod { get; internal set; }
        }

        public TransformationDefinition(string id, IDictionary<string, string> arguments, IEnumerable<string> techParams = null)
        {
          Contract.Requires(!string.IsNullOrEmpty(id));
          Contract.Requires(arguments != null);

          this.Id = id;
          // Keeps the caller's dictionary rather than a copy, so later changes to it show in
          // Arguments, equality and hashing, but not in Args, which was computed once.
          _arguments = arguments;
          // Without techParams, the shared TechnicalParametersDefinition.Empty is used.
          this.TechnicalParameters = (techParams == null) ? TechnicalParametersDefinition.Empty : new TechnicalParametersDefinition(techParams);
          this.Args = GenerateTransformationArgs();
        }

        // Temporary backward compatibility (ISD-1325).
        public bool TryGetArgumentValue(string key, out string value)
        {
            // A plain lookup: on a missing key it returns false and value is null.
            return _arguments.TryGetValue(key, out value);
        }

        #region For Identification By Value
        public override bool Equals(object obj)
        {
            return Equals(obj as TransformationDefinition);
        }

        public bool Equals(TransformationDefinition other)
        {
            // Casting to object tests null by reference rather than through the overloaded ==.
            if ((object)other == null)
            {
                return false;
            }
            // The two-way Except checks that the same pairs are present in any order; the count
            // check ends early when the sizes differ.
            return this.Id == other.Id &&
                    this._arguments.Count == other._arguments.Count &&
                    !this._arguments.Except(other._arguments).Any() &&
                    !other._arguments.Except(this._arguments).Any();
        }

        public override int GetHashCode()
        {
            int hash = this.Id.GetHashCode();
            // XOR makes the result independent of dictionary order, matching Equals; technical
            // parameters take no part.
            hash = this._arguments.Aggregate(hash * 17, (h, kv) => h ^ kv.GetHashCode()); // use seed to guarantee akward numbers for hash mulipilication
            return hash;
        }

        public static bool operator ==(TransformationDefinition lhs, TransformationDefinition rhs)
        {
            return Equals(lhs, rhs);
        }

        public static bool operator !=(TransformationDefinition lhs, TransformationDefinition rhs)
        {
            return !Equals(lhs, rhs);
        }
        #endregion

        private TransformationArguments GenerateTransformationArgs()
        {
            var transformation = new TransformationArguments();

            // Backward period. 
            string value;
            var backwardPeriod = 0;
            if (_arguments.TryGetValue(TransformationArguments.BackwardPeriodKey, out value))
            {
                // Example: "5+3" splits into "5" and "3", which give 8 when each converts to its
                // integer. A part whose conversion returns NA.Val adds nothing. The checked
                // addition throws OverflowException if the total leaves the int range.
                foreach (var period in value.Split('+'))
                {
                    var conversion = period.Convert<int>();
                    if (conversion != NA.Val)
                        backwardPeriod = checked(backwardPeriod + conversion);
                }
            }

            transformation.BackwardPeriod = backwardPeriod;

            return transformation;
        }

        public TransformationDefinition With(string id = null, IDictionary<string,string> arguments = null, IEnumerable<string> techParams = null)
        {
          // With no arguments given, the copy reuses this instance's dictionary object, so a later
          // change to that dictionary shows in both instances' Arguments.
          return new TransformationDefinition(id ?? this.Id, arguments ?? this._arguments, techParams ?? this.TechnicalParameters.TechnicalParameters);
        }
    }
}
