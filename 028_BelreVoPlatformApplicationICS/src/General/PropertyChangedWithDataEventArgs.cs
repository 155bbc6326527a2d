using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Event arguments that pass a value, two values, etc. Primarily for UI events, but event args for other sources are permitted. 
    /// </summary>
    public class PropertyChangedWithDataEventArgs : EventArgs
    {
        #region Properties

        /// <summary>
        /// The property that changed
        /// </summary>
        public string Prop
        {
            get
            {
                return this._prop;
            }
        }

        /// <summary>
        /// Additional data provided
        /// </summary>
        public object Data
        {
            get
            {
                return this._data;
            }
        }

        #endregion // Properties

        #region Constructors
        /// <summary>
        /// No null checks are made: Prop and Data may be null.
        /// </summary>
        public PropertyChangedWithDataEventArgs( string prop, object propertyData )
        {
            this._prop = prop;
            this._data = propertyData;

        }
        #endregion // Constructors
        #region Private Members
        #region Immutable
        private readonly String _prop;
        private readonly object _data;
        #endregion // Immutable
        #endregion // Private Members
    }
}
