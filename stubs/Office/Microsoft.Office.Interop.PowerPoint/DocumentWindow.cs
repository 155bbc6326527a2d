// Stands in for Office (PowerPoint): a presentation's window and its selection, and the class behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("1660E0A8-6740-48BA-AA2D-4D317EF61AFD")]
    public interface DocumentWindow
    {
        Selection Selection { get; }
        Presentation Presentation { get; }
        Panes Panes { get; }
        Pane ActivePane { get; }
        PpViewType ViewType { get; set; }

        /// <summary>The application.</summary>
        dynamic Parent { get; }

        /// <summary>The view of the window: its Slide is the first selected slide, or the first slide.</summary>
        View View { get; }

        /// <summary>msoTrue for the window of the application's active presentation.</summary>
        MsoTriState Active { get; }

        string Caption { get; }
        float Left { get; set; }
        float Top { get; set; }
        float Width { get; set; }
        float Height { get; set; }
        PpWindowState WindowState { get; set; }

        /// <summary>msoTrue while the window shows the slides in black and white (grayscale) instead of colour.</summary>
        MsoTriState BlackAndWhite { get; set; }

        /// <summary>The window's handle; the stand-in's windows have none (0).</summary>
        int HWND { get; }

        /// <summary>Makes the window's presentation the application's active one.</summary>
        void Activate();
    }

    public class DocumentWindowClass : DocumentWindow
    {
        private readonly PresentationClass _presentation;

        internal DocumentWindowClass(PresentationClass presentation)
        {
            _presentation = presentation;
            SelectionObject = new SelectionClass { App = presentation.App };
        }

        internal SelectionClass SelectionObject { get; }

        public Selection Selection => SelectionObject;
        public Presentation Presentation => _presentation;
        public Panes Panes => _panes;
        public Pane ActivePane => _panes.ActivePane;
        public PpViewType ViewType { get; set; } = PpViewType.ppViewNormal;
        public dynamic Parent => _presentation.App;
        public View View => new ViewClass(this);
        public MsoTriState BlackAndWhite { get; set; } = MsoTriState.msoFalse;
        public MsoTriState Active => _presentation.App.Active == _presentation ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        public void Activate()
        {
            _presentation.App.Active = _presentation;
        }
        public string Caption => _presentation.Name;
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; } = 960;
        public float Height { get; set; } = 600;
        public PpWindowState WindowState { get; set; } = PpWindowState.ppWindowNormal;
        public int HWND => 0;

        private readonly PanesClass _panes = new PanesClass();
    }

    [ComImport, Guid("2D7B9E40-81C5-4A36-9F0E-B4C13D6A5E82")]
    public interface View
    {
        dynamic Slide { get; }
        PpViewType Type { get; }
        int Zoom { get; set; }

        /// <summary>Shows the slide at the 1-based index: it becomes the selected slide.</summary>
        void GotoSlide(int Index);
    }

    public class ViewClass : View
    {
        private readonly DocumentWindowClass _window;

        internal ViewClass(DocumentWindowClass window)
        {
            _window = window;
        }

        public dynamic Slide
        {
            get
            {
                var slides = _window.Presentation.Slides;
                try
                {
                    return _window.Selection.SlideRange[1];
                }
                catch (COMException)
                {
                    return slides.Count > 0 ? slides[1] : null;
                }
            }
        }

        public PpViewType Type => _window.ViewType;
        public int Zoom { get; set; } = 100;

        public void GotoSlide(int Index)
        {
            _window.Presentation.Slides[Index].Select();
        }
    }
}
