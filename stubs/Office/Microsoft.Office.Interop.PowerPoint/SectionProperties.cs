// Stands in for Office (PowerPoint): the sections of a presentation, and the class behind it. The stand-in's
// presentations have no sections.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("F3A9C6E2-7D14-4B58-8E2B-0A5D9C3F6E71")]
    public interface SectionProperties
    {
        int Count { get; }

        /// <summary>The name of the section at the 1-based Index.</summary>
        string Name(int Index);

        /// <summary>The index of the first slide of the section, or -1 when it has none.</summary>
        int FirstSlide(int Index);

        int SlidesCount(int Index);
    }

    public class SectionPropertiesClass : SectionProperties
    {
        public int Count => 0;
        public string Name(int Index) => throw NoSection(Index);
        public int FirstSlide(int Index) => throw NoSection(Index);
        public int SlidesCount(int Index) => throw NoSection(Index);

        private static COMException NoSection(int index) => new COMException("No section " + index + ".");
    }
}
