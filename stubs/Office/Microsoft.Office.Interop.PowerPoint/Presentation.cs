// Stands in for Office (PowerPoint): a presentation: its slides, design and master, page setup, slide show settings,
// properties and window; and the class behind it. It runs no slide show.
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("FDE4A4AC-C6DE-46F4-97CA-2CBE5C473457")]
    public interface Presentation : _Presentation
    {
        string Name { get; }
        string FullName { get; }
        Application Application { get; }
        Slides Slides { get; }

        /// <summary>Closes the presentation; nothing is saved.</summary>
        void Close();
        PageSetup PageSetup { get; }
        PrintOptions PrintOptions { get; }

        /// <summary>The presentation's built-in properties (a DocumentProperties).</summary>
        dynamic BuiltInDocumentProperties { get; }

        /// <summary>The application.</summary>
        dynamic Parent { get; }

        Tags Tags { get; }

        /// <summary>The windows on the presentation: the one window of the stand-in.</summary>
        DocumentWindows Windows { get; }

        /// <summary>Names the next entry of the undo list; the stand-in keeps the last name given.</summary>
        void SetUndoText(string Text);

        /// <summary>The folder the presentation was saved in; empty for one never saved.</summary>
        string Path { get; }

        Designs Designs { get; }
        Master SlideMaster { get; }
        Master NotesMaster { get; }
        SlideShowSettings SlideShowSettings { get; }
        SlideShowWindow SlideShowWindow { get; }
        Fonts Fonts { get; }
        ExtraColors ExtraColors { get; }
        SectionProperties SectionProperties { get; }

        /// <summary>The presentation's custom properties (a DocumentProperties).</summary>
        dynamic CustomDocumentProperties { get; }

        MsoTriState ReadOnly { get; }

        /// <summary>Whether the presentation can be checked in to the server it was checked out from.</summary>
        bool CanCheckIn();

        /// <summary>msoTrue when the presentation was marked final.</summary>
        MsoTriState Final { get; set; }
        MsoTriState Saved { get; set; }

        /// <summary>Gives the presentation the design of a template file (one this stand-in saved): its (first) design takes the template's design name.</summary>
        void ApplyTemplate(string FileName);
    }

    [ComImport, Guid("5C8E1A37-2D49-4B06-A8F3-9E1B7C0D42A6")]
    public interface _Presentation
    {
        Application Application { get; }

        /// <summary>Writes the presentation to a file of the stand-in's own XML form, and takes that name.</summary>
        void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation, Microsoft.Office.Core.MsoTriState EmbedTrueTypeFonts = Microsoft.Office.Core.MsoTriState.msoTriStateMixed);

        /// <summary>Writes the presentation to its file (one never saved: to its name, in the current folder).</summary>
        void Save();

        /// <summary>As SaveAs, keeping the presentation's name.</summary>
        void SaveCopyAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation, Microsoft.Office.Core.MsoTriState EmbedTrueTypeFonts = Microsoft.Office.Core.MsoTriState.msoTriStateMixed);
    }

    public class PresentationClass : Presentation
    {
        internal readonly ApplicationClass App;
        private readonly SlidesClass _slides;

        internal PresentationClass(ApplicationClass app, string name)
        {
            App = app;
            Name = name;
            DesignList = new DesignsClass();
            DesignList.List.Add(new DesignClass(this, "Design 1"));
            NotesMaster = new MasterClass(this, "Notes");
            _slides = new SlidesClass(this);
            Window = new DocumentWindowClass(this);
        }

        /// <summary>The presentation's one window, where its selection is.</summary>
        internal DocumentWindowClass Window { get; }

        internal DesignsClass DesignList { get; }

        /// <summary>The RGB value of a theme colour of the presentation's (first) design.</summary>
        internal int? Theme(MsoThemeColorIndex color) => ((OfficeThemeClass)SlideMaster.Theme).Resolve(color);

        /// <summary>The folder of the file the presentation was saved to or opened from.</summary>
        public string Path => _fullName == null ? "" : System.IO.Path.GetDirectoryName(_fullName);

        public Designs Designs => DesignList;
        public Master SlideMaster => DesignList.List[0].SlideMaster;
        public Master NotesMaster { get; }
        public SlideShowSettings SlideShowSettings => new SlideShowSettingsClass(() => _slides.Count);
        public SlideShowWindow SlideShowWindow => throw new COMException("The presentation is not running a slide show.");

        /// <summary>The fonts of the text on the presentation's slides.</summary>
        public Fonts Fonts => new FontsClass(() => _slides.List.SelectMany(s => s.Shapes.Cast<Shape>())
            .Where(s => s.HasTextFrame == MsoTriState.msoTrue)
            .SelectMany(s => s.TextFrame2.TextRange.get_Runs().Cast<TextRange2>().Select(r => r.Font.Name)));

        public ExtraColors ExtraColors { get; } = new ExtraColorsClass();
        public SectionProperties SectionProperties { get; } = new SectionPropertiesClass();
        public dynamic CustomDocumentProperties { get; } = new DocumentPropertiesClass();
        public MsoTriState ReadOnly => MsoTriState.msoFalse;

        /// <summary>The stand-in's presentations are files, never checked out from a server.</summary>
        public bool CanCheckIn() => false;

        public MsoTriState Final { get; set; } = MsoTriState.msoFalse;

        /// <summary>msoFalse until the presentation is saved, or set.</summary>
        public MsoTriState Saved { get; set; } = MsoTriState.msoFalse;

        public string Name { get; private set; }

        private string _fullName;

        /// <summary>A presentation that was never saved has no path: its full name is its name.</summary>
        public string FullName
        {
            get => _fullName ?? Name;
            internal set => _fullName = value;
        }

        public Application Application => App;
        public Slides Slides => _slides;
        public PageSetup PageSetup { get; } = new PageSetupClass();
        public PrintOptions PrintOptions { get; } = new PrintOptionsClass();
        public dynamic BuiltInDocumentProperties { get; } = new Microsoft.Office.Core.DocumentPropertiesClass();
        public dynamic Parent => App;
        public Tags Tags { get; } = new TagsClass();
        public DocumentWindows Windows => new DocumentWindowsClass(Window);

        /// <summary>The name that SetUndoText gave the next undo entry.</summary>
        internal string UndoText { get; private set; }

        public void SetUndoText(string Text)
        {
            UndoText = Text;
        }

        public void SaveAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation, Microsoft.Office.Core.MsoTriState EmbedTrueTypeFonts = Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
        {
            PresentationFile.Save(this, FileName);
            FullName = FileName;
            Name = System.IO.Path.GetFileName(FileName);
            Saved = MsoTriState.msoTrue;
        }

        public void Save()
        {
            PresentationFile.Save(this, FullName);
            Saved = MsoTriState.msoTrue;
        }

        public void SaveCopyAs(string FileName, PpSaveAsFileType FileFormat = PpSaveAsFileType.ppSaveAsOpenXMLPresentation, Microsoft.Office.Core.MsoTriState EmbedTrueTypeFonts = Microsoft.Office.Core.MsoTriState.msoTriStateMixed)
        {
            PresentationFile.Save(this, FileName);
        }

        public void ApplyTemplate(string FileName)
        {
            if (!System.IO.File.Exists(FileName)) throw new COMException("The template file " + FileName + " was not found.");
            DesignList.List[0].Name = DesignList.List[0].SlideMaster.Name = PresentationFile.Load(App, FileName).DesignList.List[0].Name;
        }

        public void Close()
        {
            App.OnPresentationClose(this);
            ((PresentationsClass)App.Presentations).Remove(this);
        }
    }
}
