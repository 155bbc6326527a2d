namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Holds just a map of first to second
    /// </summary>
    public class Pair<T, U>
    {
        /// <summary>
        /// Both values are mutable after construction.
        /// </summary>
        public Pair(T first, U second)
        {
            First = first;
            Second = second;
        }

        public T First { get; set; }
        public U Second { get; set; }
    }
}
