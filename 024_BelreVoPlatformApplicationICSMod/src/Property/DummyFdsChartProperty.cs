/*
 * Placeholder property types that carry only a name, set through the base class's Name property.
 * The two subclasses add no behaviour and differ from their parent only by their runtime type.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public class DummyFdsChartProperty : BaseFdsChartProperty
    {
        public DummyFdsChartProperty(string name)
        {
            Name = name;
        }
    }

    public class DummySeriesFdsChartProperty : DummyFdsChartProperty
    {
        public DummySeriesFdsChartProperty(string name) : base(name) {}
    }

    public class NonExistingFdsChartProperty : DummyFdsChartProperty
    {
        public NonExistingFdsChartProperty(string name) : base(name) { }
    }
}
