/*
 * Wraps the pair of X and Y dimension elements of a data entry. Each getter wraps the stored
 * element afresh, and each setter stores the given wrapper's element.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsDataDimensions : IcsObject<IcsDataDimensionsElement>
    {
        internal IcsDataDimensions(IcsDataDimensionsElement xmlElement)
            : base(xmlElement)
        {
        }

        public IcsDataDimensions()
            : this(new IcsDataDimensionsElement())
        {
        }

        public IcsDataDimensionXmlObj XDimension
        {
            get
            {
                // IcsData.Name reads the object ids through this getter and the YDimension one.
                return new IcsDataDimensionXmlObj(this.XmlElement.XDimension);
            }
            set
            {
                // A null value throws NullReferenceException, as does the YDimension setter.
                this.XmlElement.XDimension = value.XmlElement;
            }
        }

        public IcsDataDimensionXmlObj YDimension
        {
            get
            {
                return new IcsDataDimensionXmlObj(this.XmlElement.YDimension);
            }
            set
            {
                this.XmlElement.YDimension = value.XmlElement;
            }
        }
    }
}
