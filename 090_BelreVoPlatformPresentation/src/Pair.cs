namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Two values that a converter hands to a binding together.
    /// </summary>
    public class Pair<TFirst, TSecond>
    {
        public Pair(TFirst first, TSecond second)
        {
            First = first;
            Second = second;
        }

        public TFirst First { get; }
        public TSecond Second { get; }
    }
}
