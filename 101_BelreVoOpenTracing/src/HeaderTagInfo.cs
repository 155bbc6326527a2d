/*
 * Pairs an incoming request header name with the string tag that the header's value is recorded
 * under.
 */
using OpenTracing.Tag;

namespace BelreVo.OpenTracing
{
    public class HeaderTagInfo
    {
        public string Header;
        public StringTag Tag;
        public HeaderTagInfo(string header, StringTag tag)
        {
            Header = header;
            Tag = tag;
        }
    }
}
