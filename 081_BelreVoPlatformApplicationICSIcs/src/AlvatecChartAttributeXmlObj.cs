/*
 * Wraps one key/value attribute element of a chart so callers read and write Key and Value as
 * plain strings that go straight into the XML element. The public constructor starts from a new
 * empty element. The internal one wraps an element that already exists, as the attributes
 * collection does for each entry it yields.
 */
using System.Xml.Serialization;

using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public sealed class AlvatecChartAttributeXmlObj : IcsObject<AlvatecChartAttributeElement>
    {
        internal AlvatecChartAttributeXmlObj(AlvatecChartAttributeElement xmlElement)
            : base(xmlElement)
        {
        }

        public AlvatecChartAttributeXmlObj()
            : this(new AlvatecChartAttributeElement())
        {
        }

        public string Key
        {
            get
            {
                return XmlElement.Key;
            }
            set
            {
                XmlElement.Key = value;
            }
        }

        public string Value
        {
            get
            {
                return XmlElement.Value;
            }
            set
            {
                XmlElement.Value = value;
            }
        }
    }
}
