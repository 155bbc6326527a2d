namespace BelreVo.TaskPane.Lib.Word
{
    /// <summary>
    /// A span of positions, from Start up to End (not included).
    /// </summary>
    public class WordRange
    {
        public WordRange(int start, int end)
        {
            Start = start;
            End = end;
        }

        public int Start { get; }
        public int End { get; }
        public int Length => End - Start;
    }
}
