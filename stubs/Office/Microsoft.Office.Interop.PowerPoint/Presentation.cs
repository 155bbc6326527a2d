// Stands in for Office (PowerPoint): a presentation and its slides, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("FDE4A4AC-C6DE-46F4-97CA-2CBE5C473457")]
    public interface Presentation
    {
        string Name { get; }
        string FullName { get; }
        Application Application { get; }
        Slides Slides { get; }

        /// <summary>Closes the presentation; nothing is saved.</summary>
        void Close();
    }

    public class PresentationClass : Presentation
    {
        internal readonly ApplicationClass App;
        private readonly SlidesClass _slides;

        internal PresentationClass(ApplicationClass app, string name)
        {
            App = app;
            Name = name;
            _slides = new SlidesClass(this);
            Window = new DocumentWindowClass(this);
        }

        /// <summary>The presentation's one window, where its selection is.</summary>
        internal DocumentWindowClass Window { get; }

        public string Name { get; }

        /// <summary>A presentation that was never saved has no path: its full name is its name.</summary>
        public string FullName => Name;

        public Application Application => App;
        public Slides Slides => _slides;

        public void Close()
        {
            ((PresentationsClass)App.Presentations).Remove(this);
        }
    }
}
