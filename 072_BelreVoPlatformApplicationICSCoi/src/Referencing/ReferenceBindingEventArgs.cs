using System;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Application.Parameters;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// Arguments about a ReferenceBinding event on a parameter.
    /// </summary>
    public class ReferenceBindingEventArgs : EventArgs
    {
        /// <summary>
        /// The fields are readonly and set only in the constructor, so the arguments never change
        /// after the event is raised.
        /// </summary>
        private readonly ParameterIdentifier _param;
        private readonly ReferenceBinding _oldBinding;
        private readonly ReferenceBinding _newBinding;

        /// <summary>
        /// Gets the identifier of the parameter being bound.
        /// </summary>
        public ParameterIdentifier Parameter
        {
            get { return _param; }
        }
        /// <summary>
        /// Gets the old ReferenceBinding.
        /// </summary>
        public ReferenceBinding OldBinding
        {
            get { return _oldBinding; }
        }
        /// <summary>
        /// Gets the new ReferenceBinding.
        /// </summary>
        public ReferenceBinding NewBinding
        {
            get { return _newBinding; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ReferenceBindingEventArgs"/> class.
        /// </summary>
        /// <param name="parameter">The identifier of the parameter being bound.</param>
        /// <param name="oldBinding">The old ReferenceBinding.</param>
        /// <param name="newBinding">The new ReferenceBinding.</param>
        public ReferenceBindingEventArgs(ParameterIdentifier parameter, ReferenceBinding oldBinding, ReferenceBinding newBinding)
        {
            // All three arguments must be non-null, so handlers can read both bindings without
            // null checks.
            Contract.Requires(parameter != null);
            Contract.Requires(oldBinding != null);
            Contract.Requires(newBinding != null);

            // The references are stored as passed, so the old and new bindings are the objects the
            // caller supplied.
            this._param = parameter;
            this._oldBinding = oldBinding;
            this._newBinding = newBinding;
        }
    }
}
