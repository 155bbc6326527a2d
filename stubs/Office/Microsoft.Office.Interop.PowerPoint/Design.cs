// Stands in for Office (PowerPoint): a design: a slide master, its layouts and theme; and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("8B3D6F2A-1E74-4C95-A0B8-5D2F9C1E6A37")]
    public interface Design
    {
        string Name { get; set; }
        Master SlideMaster { get; }
    }

    public class DesignClass : Design
    {
        internal DesignClass(PresentationClass presentation, string name)
        {
            Name = name;
            Master = new MasterClass(presentation, name, this);
        }

        internal MasterClass Master { get; }

        public string Name { get; set; }
        public Master SlideMaster => Master;
    }
}
