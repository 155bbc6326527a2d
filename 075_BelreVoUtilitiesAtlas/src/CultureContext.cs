using System;
using System.Globalization;
using System.Threading;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Provides IDisposable class for changing Culture on the current Thread.
    /// </summary>
    public static class CultureContext
    {
        /// <summary> This is English-speaking USA. </summary>
        public const int LcidUS = 0x0409;
        /// <summary> This is French-speaking Belgium. </summary>
        public const int LcidBE = 0x080C;

        /// <summary>
        /// Each instance captures the thread it was created on and restores the culture only on
        /// that thread. Dispose clears ChangedCulture, so a second Dispose does nothing.
        /// </summary>
        private class Culture : IDisposable
        {
            /// <summary> Recorded value of Culture before the ThreadContext was constructed. </summary>
            private readonly CultureInfo _origCulture;
            /// <summary> Connects to the Thread where the constructor took the current value of Culture. </summary>
            private readonly Thread _origThread;

            /// <summary>
            /// Changes the Culture on the current thread, remembering the original. When the object is Disposed, the 
            /// original Culture is restored.
            /// </summary>
            /// <param name="lcid"> Locale ID code indicating the Culture to use in the synchronous context. </param>
            internal Culture(int lcid)
            {
                _origThread = Thread.CurrentThread;
                _origCulture = _origThread.CurrentCulture;
                // When the culture already has this LCID, ChangedCulture stays false. US and BE
                // then return null, which a using statement accepts.
                if (_origCulture.LCID == lcid) return;  // No changes!
                _origThread.CurrentCulture = new CultureInfo(lcid);
                ChangedCulture = true;
            }

            /// <summary>
            /// True if we actually applied lcid.
            /// </summary>
            public bool ChangedCulture { get; private set; }

            /// <summary>
            /// Restores the original Culture.
            /// </summary>
            public void Dispose()
            {
                if (!ChangedCulture) return;    // Nothing was changed
                // Restores through the captured thread, not the thread that calls Dispose.
                _origThread.CurrentCulture = _origCulture;
                ChangedCulture = false;
            }
        }

        /// <summary>
        /// Property returning null (when the Culture is already English-speaking USA) or a valid IDisposable that
        /// changes Culture to English-speaking USA until it is disposed.
        /// </summary>
        public static IDisposable US
        {
            get
            {
                // Every read switches the culture at once, so each non-null result must be
                // disposed to switch it back.
                var c = new Culture(LcidUS);
                return c.ChangedCulture ? c : null;
            }
        }

        /// <summary>
        /// Property returning null (when the Culture is already French-speaking Belgium) or a valid IDisposable that
        /// changes Culture to French-speaking Belgium, which uses a comma for the decimal separator, until it is disposed.
        /// </summary>
        // ReSharper disable once InconsistentNaming
        public static IDisposable BE
        {
            get
            {
                Culture c = new Culture(LcidBE);
                return c.ChangedCulture ? c : null;
            }
        }
    }
}
