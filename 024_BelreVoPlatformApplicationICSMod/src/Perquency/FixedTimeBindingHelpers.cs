namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    /// <remarks>
    /// <para>Primarily used by series' IntervalManager or ChartManager, but should be available for anything else
    /// that needs a second date bound to a first date.</para>
    /// </remarks>
    public static class FixedTimeBindingHelpers
    {
        /// <returns>the date portion of the input with the time portion omitted.</returns>
        private static ContextRelativeDate GetCRDWithoutTime( ContextRelativeDate crd )
        {
            // Rebuilding from the FQL string keeps only the date part and drops the fixed time.
            if ( crd.IsFixedTime )
            {
                return new ContextRelativeDate( crd.GetFqlCompliantString() );
            }

            return crd;
        }

        /// <returns>A copy of crd with a default time set.</returns>
        /// <param name="defaultFixedTime">If no fixed time is already set, override it with this.</param>
        /// <remarks>
        /// <para>Time probably should technically have a timezone/location associated with it, but we don't do that yet.
        /// ... This is mostly relevant if there's no fixed time on crd.</para>
        /// </remarks>
        private static ContextRelativeDate GetCRDWithFixedTime( ContextRelativeDate crd, System.TimeSpan defaultFixedTime )
        {
            if ( !crd.IsFixedTime )
            {
                // Only a date without a time gets the default; an existing fixed time is kept.
                return new ContextRelativeDate( crd.GetFqlCompliantString(), defaultFixedTime );
            }

            return crd;
        }

        private static bool FixedTimeAdded( ContextRelativeDate old, ContextRelativeDate newVal )
        {
            return !old.IsFixedTime && newVal.IsFixedTime;
        }

        private static bool FixedTimeRemoved( ContextRelativeDate old, ContextRelativeDate newVal )
        {
            return old.IsFixedTime && !newVal.IsFixedTime;
        }

        /// <summary>
        /// Given old and new values for some start or end date, copies the time portion (if any) to boundValue.
        /// </summary>
        /// <returns>boundValue, modified in accordance with the behavior above.</returns>
        /// <remarks>
        /// <para>Logic is shared by series IntervalManager and ChartManager</para>
        /// </remarks>
        public static ContextRelativeDate SyncIsFixedTime( ContextRelativeDate oldValue, ContextRelativeDate newValue, ContextRelativeDate boundValue )
        {
            // Only a transition matters: when the edited date gains a time, the bound date gets
            // the same time of day unless it already has one; when the edited date loses its time,
            // the bound date loses its time too. An unchanged state leaves the bound date
            // untouched.
            if ( FixedTimeAdded( oldValue, newValue ) )
            {
                // Value is safe to read here because newValue is known to be fixed-time.
                return GetCRDWithFixedTime( boundValue, newValue.GetTimePortion().Value );
            }
            if ( FixedTimeRemoved( oldValue, newValue ) )
            {
                return GetCRDWithoutTime( boundValue );
            }

            return boundValue;
        }
    }
}
