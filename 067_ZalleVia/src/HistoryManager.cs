namespace ZalleVia
{
    /// <summary>
    /// Management of <see cref="ReenableHistory"/>, kept as a singleton so clients do not
    /// need to know about persistence plumbing or context.
    /// </summary>
    public static class HistoryManager
    {
        /// <summary>
        /// Not synchronised; first use from two threads can each load and persist their own copy.
        /// </summary>
        private static ReenableHistory _history;

        /// <summary>
        /// Instance history, loaded from the registry on first use. Set it to replace it for a new instance.
        /// </summary>
        public static ReenableHistory History
        {
            get
            {
                if (_history == null)
                {
                    // Loaded once and written straight back, so the registry holds the loaded form
                    // from first use onward.
                    _history = ReenableHistory.FromRegistry();
                    _history.PersistToRegistry();
                }

                return _history;
            }
            set
            {
                // Assigning null makes the next read reload from the registry.
                _history = value;
            }
        }

        /// <summary>
        /// Returns whether or not the specified item should be ignored - that is, disable should not be attempted yet again.
        /// </summary>
        public static bool ShouldIgnore(DisabledEntry entry)
        {
            // Each of these forwards to History, so the first call of any of them triggers the
            // registry load.
            return History.ShouldIgnore(entry);
        }
        
        /// <summary>
        /// Adds the entry provided to history - it will then be ignored for some time interval.
        /// </summary>
        public static void AddDisabledEntry(DisabledEntry entry)
        {
            History.AddEntry(entry);
        }

        /// <summary>
        /// Gets whether or not any add-in has been ignored.
        /// </summary>
        public static bool HasIgnoredAddin()
        {
            return History.HasIgnoredAddin();
        }

        /// <summary>
        /// Clears the complete history of previously disabled entries.
        /// </summary>
        public static void ClearAllHistory()
        {
            History.ClearAllHistory();
        }
    }
}
