/*
 * Wraps the list of data elements of a series and exposes them as IcsData objects.
 */
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class IcsDatas : IcsObject<IcsDatasElement>
    {
        internal IcsDatas(IcsDatasElement xmlElement)
            : base(xmlElement)
        {
        }

        public IcsDatas()
            : this(new IcsDatasElement())
        {
        }

        public IEnumerable<IcsData> Datas
        {
            get
            {
                // Null slots are skipped, and the sequence is lazy, so each enumeration makes new
                // IcsData wrappers. ICSChartOptions walks this sequence to index data by name.
                return this.XmlElement.Values
                                      .Where(e => e != null)
                                      .Select(e => new IcsData(e));
            }
            set
            {
                // A null sequence stores a null array rather than an empty one.
                this.XmlElement.Values = IcsObject<IcsDataElement>.Unwrap(value);
            }
        }
    }
}
