/*
 * Wraps the element that lists draw style managers. Its entries are exposed as DrawStyleManager
 * objects, and a given sequence is stored back as an element array. Unlike the other wrappers
 * here, the constructor that takes an element is public.
 */
using System.Linq;
using System.Xml.Serialization;

using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class DrawStyleManagers : IcsObject<DrawStyleManagersElement>
    {
        public System.Collections.Generic.IEnumerable<DrawStyleManager> DrawStyleManagerItems
        {
            get
            {
                // Entries pass through WhereNotNull before wrapping, and every enumeration makes a
                // new wrapper for each entry.
                return XmlElement.Managers
                    .WhereNotNull()
                    .Select(e => new DrawStyleManager(e));
            }
            set
            {
                // A null sequence stores a null array.
                XmlElement.Managers = IcsObject<DrawStyleManagerElement>.Unwrap(value);
            }
        }

        public DrawStyleManagers(DrawStyleManagersElement xmlElement)
            : base(xmlElement)
        {
        }

        public DrawStyleManagers()
            : this(new DrawStyleManagersElement())
        {
        }
    }
}
