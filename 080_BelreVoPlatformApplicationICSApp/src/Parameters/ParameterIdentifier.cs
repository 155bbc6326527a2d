namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using System.Diagnostics.Contracts;
    using Model.Proxies;

    /// <summary>
    /// An object that uniquely identifies an instance of a parameter. We need all parameters of the same descriptor and
    /// model instance to have the same controller, so we key off the model and the descriptor to make this lookup easy.
    /// </summary>
    public sealed class ParameterIdentifier : IEquatable<ParameterIdentifier>
    {
        readonly ApplicationParameterDescriptor _descriptor;
        readonly ModelProxy _model;

        public ApplicationParameterDescriptor Descriptor
        {
            get { return _descriptor; }
        }

        public ModelProxy Model
        {
            get { return _model; }
        }

        public ParameterIdentifier(ApplicationParameterDescriptor descriptor, ModelProxy model)
        {
            Contract.Requires(descriptor != null);
            Contract.Requires(model != null);

            _descriptor = descriptor;
            _model = model;
        }

        #region IEquatable<ParameterIdentifier> Members

        public bool Equals(ParameterIdentifier other)
        {
            // "other != null" goes through the overloaded operator, which calls object.Equals and
            // returns false on null without coming back here.
            return other != null
                && other._descriptor == _descriptor
                && other._model == _model;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as ParameterIdentifier);
        }

        public override int GetHashCode()
        {
            // XOR of the two hashes. Swapping which object is descriptor and which is model would
            // give the same hash, but Equals still tells such keys apart.
            return _descriptor.GetHashCode() ^ _model.GetHashCode();
        }

        #endregion

        /// <summary>
        /// object.Equals handles null on either side, so two null identifiers compare equal and one
        /// null compares unequal.
        /// </summary>
        public static bool operator ==(ParameterIdentifier first, ParameterIdentifier second)
        {
            return Equals(first, second);
        }

        public static bool operator !=(ParameterIdentifier first, ParameterIdentifier second)
        {
            return !Equals(first, second);
        }
    }
}
