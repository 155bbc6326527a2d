namespace BelreVo.Platform.Application.ICS.Model.FdsChart {
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using BelreVo.Interop.WelleDorUnicode;

    /// <summary>
    /// Gives the parameters used to call various Add*DataObject methods on <see cref="FDSChartCtrl"/>.
    /// </summary>
    public sealed class AddFdsChartDataObjectParameters : IEquatable<AddFdsChartDataObjectParameters> {
        /// <summary>
        /// Gets the name of the data object.
        /// </summary>
        public string Name { get; private set; }

        /// <summary>
        /// Gets the add flag for the data object.
        /// </summary>
        public AddFlags AddFlag { get; private set; }

        /// <summary>
        /// Gets the label for the data object.
        /// </summary>
        public string Label { get; private set; }

        /// <summary>
        /// Gets the data array for the data object.
        /// </summary>
        public IEnumerable<IComparable> DataArray { get; private set; }

        /// <summary>
        /// Gets the build attributes for the data object.
        /// </summary>
        public IEnumerable<string> BuildAttributes { get; private set; }

        /// <summary>
        /// Gets the user attributes for the data object.
        /// </summary>
        public IEnumerable<string> UserAttributes { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="AddFdsChartDataObjectParameters"/> class.
        /// </summary>
        /// <param name="name">The name of the data object.</param>
        /// <param name="addFlag">The add flag for the data object.</param>
        /// <param name="label">The label for the data object.</param>
        /// <param name="data">The data array for the data object.</param>
        /// <param name="buildAttributes">The build attributes for the data object.</param>
        /// <param name="userAttributes">The user attributes for the data object.</param>
        public AddFdsChartDataObjectParameters(string name, AddFlags addFlag, string label, IEnumerable<IComparable> data, IEnumerable<string> buildAttributes, IEnumerable<string> userAttributes) {
            // Null is rejected for every reference argument; use Empty or empty sequences instead
            // of null.
            Contract.Requires(name != null);
            Contract.Requires(label != null);
            Contract.Requires(data != null);
            Contract.Requires(buildAttributes != null);
            Contract.Requires(userAttributes != null);

            Name = name;
            AddFlag = addFlag;
            Label = label;
            // The data sequence is stored as given, not copied, so a lazy sequence is
            // re-enumerated by each Equals, ToString and With, while both attribute lists are
            // copied at construction.
            DataArray = data;
            BuildAttributes = new List<string>(buildAttributes);
            UserAttributes = new List<string>(userAttributes);
        }

        /// <summary>
        /// Indicates if another instance has equal value to this instance.
        /// </summary>
        /// <param name="other">
        /// The object to compare.
        /// </param>
        /// <returns>
        /// True if the values are the same.
        /// </returns>
        public bool Equals(AddFdsChartDataObjectParameters other) {
            if (ReferenceEquals(other, null)) {
                return false;
            }

            if (ReferenceEquals(this, other)) {
                return true;
            }

            if (GetType() != other.GetType()) {
                return false;
            }

            // Attributes are compared as sets, so order and duplicates are ignored: ["a","a","b"]
            // equals ["b","a"].
            var buildAttr1 = new HashSet<string>(BuildAttributes);
            var userAttr1 = new HashSet<string>(UserAttributes);
            var buildAttr2 = new HashSet<string>(other.BuildAttributes);
            var userAttr2 = new HashSet<string>(other.UserAttributes);

            // Data, unlike the attributes, must match element by element in the same order.
            return string.Equals(Name, other.Name)
                && AddFlag == other.AddFlag
                && string.Equals(Label, other.Label, StringComparison.Ordinal)
                && DataArray.SequenceEqual(other.DataArray)
                && buildAttr1.SetEquals(buildAttr2)
                && userAttr1.SetEquals(userAttr2);
        }

        /// <summary>
        /// Indicates if another instance has equal value to this instance.
        /// </summary>
        /// <param name="obj">
        /// The object to compare.
        /// </param>
        /// <returns>
        /// True if the values are the same.
        /// </returns>
        public override bool Equals(object obj) {
            if (obj == null) {
                return false;
            }

            if (ReferenceEquals(this, obj)) {
                return true;
            }

            if (GetType() != obj.GetType()) {
                return false;
            }

            // The exact-type check above already guarantees the cast succeeds.
            return obj is AddFdsChartDataObjectParameters && Equals((AddFdsChartDataObjectParameters)obj);
        }

        /// <summary>
        /// The hash code of the instance.
        /// </summary>
        /// <returns>
        /// The hash code.
        /// </returns>
        public override int GetHashCode() {
            // There is no need to take in account the build attributes and user attributes, since the
            // collision chance is low, while running a contains test on a hash map would have the same time-complexity
            //  as getting them in the first place, once the hash code is calculated.
            unchecked {
                // Only Name, AddFlag and Label feed the hash, so instances differing only in data
                // or attributes share a hash code but still compare unequal, which keeps hash code
                // and Equals consistent.
                var hashCode = Name.GetHashCode();
                hashCode = (hashCode * 397) ^ AddFlag.GetHashCode();
                hashCode = (hashCode * 397) ^ Label.GetHashCode();
                return hashCode;
            }
        }

        /// <summary>
        /// Determines whether the left instance has an equal value as the right.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>True if the objects have an equal value.</returns>
        public static bool operator ==(AddFdsChartDataObjectParameters left, AddFdsChartDataObjectParameters right) {
            // This resolves to object.Equals, which handles null on either side and then calls the
            // override, so two null operands are equal.
            return Equals(left, right);
        }

        /// <summary>
        /// Determines whether the object on the left is not equal to the object on the right.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="right">The right.</param>
        /// <returns>True if the object's aren't equal.</returns>
        public static bool operator !=(AddFdsChartDataObjectParameters left, AddFdsChartDataObjectParameters right) {
            return !Equals(left, right);
        }

        /// <summary>
        /// The <see cref="string"/> representation of the instance.
        /// </summary>
        /// <returns>
        /// The <see cref="string"/> representation.
        /// </returns>
        public override string ToString() {
            // Each data value and attribute is put on its own line, so the result spans many lines
            // for large series.
            Contract.Ensures(Contract.Result<string>() != null);

            return string.Format("Name: '{0}'{1}AddFlag: '{2}'{3}Label: '{4}'{5}Data: [{6}]{7}Build Attributes: [{8}]{9}User Attributes: [{10}]",
                Name,
                Environment.NewLine,
                AddFlag,
                Environment.NewLine,
                Label,
                Environment.NewLine,
                string.Join(Environment.NewLine, DataArray),
                Environment.NewLine,
                string.Join(Environment.NewLine, BuildAttributes),
                Environment.NewLine,
                string.Join(Environment.NewLine, UserAttributes));
        }

        /// <summary>
        /// Gets an empty instance.
        /// </summary>
        public static readonly AddFdsChartDataObjectParameters Empty
            = new AddFdsChartDataObjectParameters(string.Empty, default(AddFlags), string.Empty, Enumerable.Empty<IComparable>(), Enumerable.Empty<string>(), Enumerable.Empty<string>());

        /// <summary>
        /// Builds a new instance from the current instance, but with the properties given are
        /// changed.
        /// </summary>
        /// <param name="name">The new name, or null to use current instance's name.</param>
        /// <param name="addFlag">The new add flag, or null to use current instance's add flag.</param>
        /// <param name="label">The new label, or null to use current instance's label.</param>
        /// <param name="data">The new data, or null to use current instance's data.</param>
        /// <param name="buildAttributes">The new build attributes, or null to use current instance's build attributes.</param>
        /// <param name="userAttributes">The new user attributes, or null to use current instance's user attributes.</param>
        /// <returns>The new instance.</returns>
        public AddFdsChartDataObjectParameters With(
            string name = null,
            AddFlags? addFlag = null,
            string label = null,
            IEnumerable<IComparable> data = null,
            IEnumerable<string> buildAttributes = null,
            IEnumerable<string> userAttributes = null) {
            // Null means keep the current value, so With cannot set a field to null, which the
            // constructor would reject anyway; kept data is shared by reference with this
            // instance.
            return new AddFdsChartDataObjectParameters(name ?? this.Name,
                addFlag ?? this.AddFlag,
                label ?? this.Label,
                data ?? this.DataArray,
                buildAttributes ?? this.BuildAttributes,
                userAttributes ?? this.UserAttributes);
        }
    }
}
