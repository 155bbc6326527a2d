/*
 * Wraps the element that holds a chart object's attribute list. Its entries are exposed as
 * AlvatecChartAttributeXmlObj wrappers, and a given sequence of wrappers is stored back as a plain
 * element array.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Serialization;

using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class AlvatecChartAttributesXmlObj : IcsObject<AlvatecChartAttributesElement>
    {
        internal AlvatecChartAttributesXmlObj(AlvatecChartAttributesElement xmlElement)
            : base(xmlElement)
        {
        }

        public AlvatecChartAttributesXmlObj()
            : this(new AlvatecChartAttributesElement())
        {
        }

        public System.Collections.Generic.IEnumerable<AlvatecChartAttributeXmlObj> AttributeKeyValuePairs
        {
            get
            {
                // This sequence is lazy, so each enumeration makes new wrappers around the stored
                // elements. A Key or Value written through such a wrapper goes into that stored
                // element.
                return XmlElement.AlvatecChartAttributes
                    .Select(e => new AlvatecChartAttributeXmlObj(e));
            }
            set
            {
                // The setter stores the wrapped elements as an array, and a null sequence stores
                // null rather than an empty array.
                XmlElement.AlvatecChartAttributes = IcsObject<AlvatecChartAttributeElement>.Unwrap(value);
            }
        }
    }
}
