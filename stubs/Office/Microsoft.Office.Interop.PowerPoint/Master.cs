// Stands in for Office (PowerPoint): a slide master: its shapes, layouts, text styles and theme; and the class
// behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("D1A7C4E9-2F58-4B36-9E03-6C8B5A2D7F14")]
    public interface Master
    {
        string Name { get; set; }
        Shapes Shapes { get; }
        CustomLayouts CustomLayouts { get; }
        TextStyles TextStyles { get; }
        OfficeTheme Theme { get; }
        Design Design { get; }
    }

    public class MasterClass : Master
    {
        internal MasterClass(PresentationClass presentation, string name, DesignClass design = null)
        {
            Name = name;
            _design = design;
            Theme = new OfficeThemeClass();
            Shapes = new ShapesClass(this, ((OfficeThemeClass)Theme).Resolve);
            CustomLayouts = new CustomLayoutsClass(presentation, this);
        }

        public string Name { get; set; }
        public Shapes Shapes { get; }
        public CustomLayouts CustomLayouts { get; }
        public TextStyles TextStyles { get; } = new TextStylesClass();
        public OfficeTheme Theme { get; }

        /// <summary>The design of a slide master; a notes master has none.</summary>
        public Design Design => _design ?? throw new COMException("A notes master has no design.");

        private readonly DesignClass _design;
    }
}
