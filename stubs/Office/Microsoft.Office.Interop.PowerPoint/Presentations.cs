// Stands in for Office (PowerPoint): the application's open presentations, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4714BB33-5BC9-494D-82E0-163F2FE34E7A")]
    public interface Presentations : IEnumerable
    {
        int Count { get; }

        /// <summary>A presentation by its 1-based position or its name.</summary>
        [IndexerName("_Default")]
        Presentation this[object Index] { get; }

        /// <summary>As the indexer, for callers that name the member.</summary>
        Presentation Item(object Index);

        /// <summary>A new, empty presentation, made the active one.</summary>
        Presentation Add(MsoTriState WithWindow = MsoTriState.msoTrue);

        /// <summary>Opens a file that this stand-in saved (SaveAs, SaveCopyAs).</summary>
        Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue);
    }

    public class PresentationsClass : Presentations
    {
        private readonly ApplicationClass _app;
        internal readonly List<PresentationClass> List = new List<PresentationClass>();
        private int _made;

        internal PresentationsClass(ApplicationClass app)
        {
            _app = app;
        }

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Presentation this[object Index]
        {
            get
            {
                PresentationClass found = Index is string name
                    ? List.Find(p => p.Name == name)
                    : Index is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return found ?? throw new COMException("No presentation " + Index + ".");
            }
        }

        public Presentation Item(object Index) => this[Index];

        public Presentation Open(string FileName, MsoTriState ReadOnly = MsoTriState.msoFalse, MsoTriState Untitled = MsoTriState.msoFalse, MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            if (!System.IO.File.Exists(FileName))
                throw new COMException("PowerPoint could not open the file " + FileName + ".");
            var presentation = PresentationFile.Load(_app, FileName);
            List.Add(presentation);
            // Opened without a window, it leaves the active presentation as it is (as Office does).
            if (WithWindow != MsoTriState.msoFalse || _app.Active == null)
                _app.Active = presentation;
            return presentation;
        }

        public Presentation Add(MsoTriState WithWindow = MsoTriState.msoTrue)
        {
            var presentation = new PresentationClass(_app, "Presentation" + ++_made);
            List.Add(presentation);
            _app.Active = presentation;
            return presentation;
        }

        internal void Remove(PresentationClass presentation)
        {
            List.Remove(presentation);
            if (_app.Active == presentation)
                _app.Active = List.Count > 0 ? List[List.Count - 1] : null;
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
