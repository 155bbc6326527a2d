// Stands in for Office (Word): the application, and the class that `new Application()` and
// CreateObject("Word.Application") make. The interface's first part is the copy in
// 033_BelreVoCOIWidgetsCoiHook (Name); this part adds what the callers use.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public partial interface _Application
    {
        string Version { get; }
        bool Visible { get; set; }
        Documents Documents { get; }
        Document ActiveDocument { get; }
        void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);

        /// <summary>The active document's selection; with no document open, this throws as Word does.</summary>
        Selection Selection { get; }

        /// <summary>The active document's window; with no document open, this throws as Word does.</summary>
        Window ActiveWindow { get; }

        Windows Windows { get; }

        /// <summary>"Name - Word" of the active document, or "Word".</summary>
        string Caption { get; set; }

        /// <summary>True when a user, not a program, started Word.</summary>
        bool UserControl { get; set; }

        Microsoft.Office.Core.CommandBars CommandBars { get; }

        /// <summary>The web options (UpdateLinksOnSave, ...), as a property bag.</summary>
        dynamic DefaultWebOptions();

        /// <summary>FileDialog[Type]: the application's file or folder dialog (office's FileDialog).</summary>
        Microsoft.Office.Core.FileDialogIndexer FileDialog { get; }

        /// <summary>The application's build; the stand-in's is 0.</summary>
        string Build { get; }

        /// <summary>A length in points as inches (72 points an inch).</summary>
        float PointsToInches(float Points);

        /// <summary>A length in inches as points.</summary>
        float InchesToPoints(float Inches);
    }

    [ComImport, Guid("085C7E77-015C-4278-8E63-1B7B3B06AA98"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application
    {
    }

    [ProgId("Word.Application"), ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ApplicationClass : Application
    {
        private readonly DocumentsClass _documents;

        public ApplicationClass()
        {
            _documents = new DocumentsClass(this);
        }

        internal DocumentClass Active { get; set; }

        public string Name => "Microsoft Word";
        public float PointsToInches(float Points) => Points / 72f;
        public float InchesToPoints(float Inches) => Inches * 72f;
        public string Version => "16.0";
        public bool Visible { get; set; }
        public Documents Documents => _documents;
        public Microsoft.Office.Core.FileDialogIndexer FileDialog { get; } = new Microsoft.Office.Core.FileDialogIndexer();
        public string Build => "0";
        public Document ActiveDocument => Active ?? throw new COMException("No document is open.");

        /// <summary>Closes every document without saving.</summary>
        private readonly dynamic _webOptions = new Microsoft.Office.Core.FormatBag();
        private string _caption;

        public Selection Selection => ActiveWindow.Selection;
        public Window ActiveWindow => (Active ?? throw new COMException("This command is not available because no document is open.")).Window;
        public Windows Windows => new WindowsClass(_documents.List.ConvertAll(d => d.Window).ToArray());

        public string Caption
        {
            get => _caption ?? (Active != null ? Active.Window.Caption : "Word");
            set => _caption = value;
        }

        public bool UserControl { get; set; }
        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBarsClass();

        public dynamic DefaultWebOptions()
        {
            _webOptions.UpdateLinksOnSave = _webOptions.UpdateLinksOnSave is bool ? _webOptions.UpdateLinksOnSave : true;
            return _webOptions;
        }

        public void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            _documents.List.Clear();
            Active = null;
        }
    }
}
