/*
 * Wraps another IApplicationState, forwards every read, write and close to it, and remembers the
 * last value seen for each key. Only successful reads and all writes are recorded, and a later
 * access to a key overwrites its earlier entry. GetAccessLog and GetAccessDictionaryCopy report
 * that record after the accesses have happened.
 */
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;
using System.Text;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Allows for logging the accesses over a specific period for accesses over a specified period.
    /// </summary>
    public class ApplicationStateLogger : IApplicationState, IDisposable
    {
        public ApplicationStateLogger( IApplicationState state )
        {
            // A null state is rejected here, so every later call can forward to it without a
            // check.
            if (state == null)
            {
                throw new ArgumentNullException( "Requires state." );
            }

            this._appState = state;
        }

        public Boolean Read( string key, out object value )
        {
            return this.Read<object>( key, out value );
        }


        public Boolean Read<T>( String key, out T value )
        {
            var success = this._appState.Read( key, out value );

            // Only a successful read is recorded; a failed read leaves any earlier entry for the
            // key unchanged.
            if (success)
            {
                this._keyAccesses[key] = value;
            }

            return success;
        }

        public void Write( String key, Object value )
        {
            // The value is recorded before forwarding, so it stays in the record even if the
            // wrapped Write throws.
            this._keyAccesses[key] = value;
            this._appState.Write( key, value );
        }

        public void Close()
        {
            // Closing the logger closes the wrapped state as well, and Dispose takes the same
            // path.
            this._appState.Close();
        }

        public void Dispose()
        {
            this.Close();
        }

        public String GetAccessLog()
        {
            string format = "\"{0}\" = \"{1}\"";

            StringBuilder builder = new StringBuilder();

            foreach (var kvPair in this._keyAccesses)
            {
                builder.AppendLine( string.Format( format, kvPair.Key, kvPair.Value ) );
            }

            return builder.ToString();
        }

        public IDictionary<string, object> GetAccessDictionaryCopy()
        {
            // The copy has its own entries, so later accesses do not change it, but the value
            // objects themselves are shared.
            return new Dictionary<string, object>( this._keyAccesses );
        }

        private IApplicationState _appState;

        private Dictionary<string, Object> _keyAccesses = new Dictionary<string, object>();
    }
}
