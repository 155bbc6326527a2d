// Stands in for Office (PowerPoint): the application, and the class that `new Application()` and
// CreateObject("PowerPoint.Application") make. The interface's first part is the copy in
// 033_BelreVoCOIWidgetsCoiHook (Name); this part adds what the callers use.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    public partial interface _Application
    {
        string Version { get; }
        MsoTriState Visible { get; set; }
        Presentations Presentations { get; }
        Presentation ActivePresentation { get; }
        DocumentWindow ActiveWindow { get; }
        void Quit();
        int HWND { get; }
        PpAlertLevel DisplayAlerts { get; set; }
        Microsoft.Office.Core.CommandBars CommandBars { get; }
        DefaultWebOptions DefaultWebOptions { get; }
        SlideShowWindows SlideShowWindows { get; }

        /// <summary>The document windows of the open presentations.</summary>
        DocumentWindows Windows { get; }

        /// <summary>The folder the application is installed in.</summary>
        string Path { get; }

        /// <summary>Runs a macro; the stand-in holds none, so every name is unknown.</summary>
        object Run(string MacroName, params object[] safeArrayOfParams);

        /// <summary>FileDialog[Type]: the application's file or folder dialog (office's FileDialog).</summary>
        Microsoft.Office.Core.FileDialogIndexer FileDialog { get; }

        /// <summary>The application's build; the stand-in's is 0.</summary>
        string Build { get; }

        /// <summary>Brings the application's window to the front; the stand-in shows none.</summary>
        void Activate();
    }

    public delegate void EApplication_PresentationCloseEventHandler(Presentation Pres);

    public delegate void EApplication_WindowSelectionChangeEventHandler(Selection Sel);

    /// <summary>The application's events: PresentationClose is raised as a presentation closes,
    /// WindowSelectionChange as a window's selection changes.</summary>
    [ComImport, Guid("0657D944-67D6-427D-884B-2A29710327DF")]
    public interface EApplication_Event
    {
        event EApplication_PresentationCloseEventHandler PresentationClose;

        event EApplication_WindowSelectionChangeEventHandler WindowSelectionChange;
    }

    [ComImport, Guid("2EF52CBC-C16A-4C44-BED3-8843404B6C70"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application, EApplication_Event
    {
    }

    [ProgId("PowerPoint.Application"), ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ApplicationClass : Application
    {
        private readonly PresentationsClass _presentations;

        public ApplicationClass()
        {
            _presentations = new PresentationsClass(this);
        }

        internal PresentationClass Active { get; set; }

        public event EApplication_PresentationCloseEventHandler PresentationClose;

        internal void OnPresentationClose(Presentation presentation) => PresentationClose?.Invoke(presentation);

        public event EApplication_WindowSelectionChangeEventHandler WindowSelectionChange;

        internal void OnWindowSelectionChange(Selection selection) => WindowSelectionChange?.Invoke(selection);

        public string Name => "Microsoft PowerPoint";
        public string Version => "16.0";
        public MsoTriState Visible { get; set; } = MsoTriState.msoFalse;
        public Presentations Presentations => _presentations;
        public Microsoft.Office.Core.FileDialogIndexer FileDialog { get; } = new Microsoft.Office.Core.FileDialogIndexer();
        public string Build => "0";
        public Presentation ActivePresentation => Active ?? throw new COMException("No presentation is open.");
        public DocumentWindow ActiveWindow => (Active ?? throw new COMException("No presentation is open.")).Window;

        public DocumentWindows Windows => new DocumentWindowsClass(_presentations.List.Select(p => p.Window).ToArray());

        /// <summary>The stand-in is installed where the program is.</summary>
        public string Path => AppDomain.CurrentDomain.BaseDirectory.TrimEnd(System.IO.Path.DirectorySeparatorChar);

        /// <summary>Closes every presentation without saving.</summary>
        public int HWND => 0;
        public PpAlertLevel DisplayAlerts { get; set; } = PpAlertLevel.ppAlertsAll;
        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBarsClass();
        public DefaultWebOptions DefaultWebOptions { get; } = new DefaultWebOptionsClass();
        public SlideShowWindows SlideShowWindows { get; } = new SlideShowWindowsClass();

        /// <summary>The shapes that Cut or Copy put on the clipboard, for Paste; they take the place of a picture copied before.</summary>
        internal ShapeClass[] Clipboard
        {
            get => _clipboard;
            set
            {
                _clipboard = value;
                ClipboardCopiedAt = System.Diagnostics.Stopwatch.GetTimestamp();
            }
        }
        private ShapeClass[] _clipboard;

        /// <summary>When Cut or Copy put the shapes on the clipboard (a Stopwatch time).</summary>
        internal long ClipboardCopiedAt { get; private set; }

        /// <summary>The slides that Copy or Cut put on the clipboard, for Slides.Paste.</summary>
        internal SlideClass[] SlideClipboard { get; set; }

        public object Run(string MacroName, params object[] safeArrayOfParams)
        {
            throw new COMException("Cannot run the macro '" + MacroName + "'. The macro may not be available.");
        }

        public void Activate()
        {
        }

        public void Quit()
        {
            _presentations.List.Clear();
            Active = null;
        }
    }
}
