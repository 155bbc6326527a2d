/*
 * Places clipboard data described by a dictionary of named attributes.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    public interface ClipboardHandler
    {
        void SetClipboardData(Dictionary<string, object> attributes);
    }
}
