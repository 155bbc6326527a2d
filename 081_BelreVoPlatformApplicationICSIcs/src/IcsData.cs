/*
 * Wraps one data entry of a series: its axis info, data source descriptor id, and X and Y
 * dimensions. Its Name is not stored but derived from the two dimension object ids, and
 * ICSChartOptions uses that Name as the key to look data up.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsData : IcsObject<IcsDataElement>
    {
        internal IcsData(IcsDataElement xmlElement)
            : base(xmlElement)
        {
        }
        public IcsData()
            : this(new IcsDataElement())
        {
        }

        public static string BuildName(string xDimensionId, string yDimensionId)
        {
            // The ids are joined with no separator, so "id1" and "id2" give "id1id2".
            // string.Format treats a null id as empty.
            return string.Format("{0}{1}", xDimensionId, yDimensionId);
        }

        public string Name
        {
            get
            {
                // Name is read-only and recomputed on every access, so it follows changes to
                // either dimension's object id.
                return BuildName(this.DataDimensions.XDimension.AlvatecChartObjectId, this.DataDimensions.YDimension.AlvatecChartObjectId);
            }
        }

        public string XAxisInfo
        {
            get
            {
                return this.XmlElement.XAxisInfo;
            }
            set
            {
                this.XmlElement.XAxisInfo = value;
            }
        }

        public IcsDataDimensions DataDimensions
        {
            get
            {
                return new IcsDataDimensions(this.XmlElement.DataDimensions);
            }
            set
            {
                this.XmlElement.DataDimensions = value.XmlElement;
            }
        }

        public string DataSourceDescriptorId
        {
            get
            {
                return this.XmlElement.DataSourceDescriptorId;
            }
            set
            {
                this.XmlElement.DataSourceDescriptorId = value;
            }
        }
    }
}
