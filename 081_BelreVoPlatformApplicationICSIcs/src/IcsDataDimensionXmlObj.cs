/*
 * Wraps one data dimension element. It exposes the chart object id, which feeds IcsData.Name, and
 * the attribute collection for that dimension.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsDataDimensionXmlObj : IcsObject<IcsDataDimensionElement>
    {
        internal IcsDataDimensionXmlObj(IcsDataDimensionElement xmlElement)
            : base(xmlElement)
        {
        }

        public IcsDataDimensionXmlObj()
            : this(new IcsDataDimensionElement())
        {
        }

        public string AlvatecChartObjectId
        {
            get
            {
                return this.XmlElement.AlvatecChartObjectId;
            }
            set
            {
                this.XmlElement.AlvatecChartObjectId = value;
            }
        }

        public AlvatecChartAttributesXmlObj AlvatecChartAttributes
        {
            get
            {
                // Each read makes a new wrapper over the stored attributes element.
                return new AlvatecChartAttributesXmlObj(this.XmlElement.AlvatecChartAttributes);
            }
            set
            {
                // A null value throws NullReferenceException because its element is read directly.
                this.XmlElement.AlvatecChartAttributes = value.XmlElement;
            }
        }
    }
}
