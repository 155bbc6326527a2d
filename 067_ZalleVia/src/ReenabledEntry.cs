/*
 * Immutable summary of one re-enabled add-in: its DisabledEntry text and whether it became
 * ignored.
 */
namespace ZalleVia
{
    public class ReenabledEntry
    {
        public readonly string NameAndPath;
        public readonly bool BecameIgnored;

        public ReenabledEntry(DisabledEntry entry, bool becameIgnored)
        {
            NameAndPath = entry.ToString();
            BecameIgnored = becameIgnored;
        }
    }
}
