// Stands in for Office (Excel): the text frame of a shape (a cell note's box). Its characters are
// reached late bound, as the callers reach them.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("F7D43782-F5C0-4504-A32F-F70759E41E2C")]
    public interface TextFrame
    {
        bool AutoSize { get; set; }

        /// <summary>Characters[Start, Length] of the frame's text (Count, Text, Font, Insert).</summary>
        dynamic Characters([Optional] object Start, [Optional] object Length);
    }
}

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>The text frame of a cell note's box: its characters are the note's text.</summary>
    public class TextFrameClass : TextFrame
    {
        private readonly CommentClass _note;

        internal TextFrameClass(CommentClass note)
        {
            _note = note;
        }

        public bool AutoSize { get; set; }

        public dynamic Characters([Optional] object Start, [Optional] object Length) =>
            new NoteCharactersClass(_note, A1.ToInt(Start, 1), A1.Given(Length) == null ? -1 : A1.ToInt(Length, -1));
    }

    /// <summary>Characters of a note's text. The stand-in keeps no fonts in notes: a run's font is its own.</summary>
    public class NoteCharactersClass
    {
        private readonly CommentClass _note;
        private readonly int _start;
        private readonly int _length;

        internal NoteCharactersClass(CommentClass note, int start, int length)
        {
            _note = note;
            _start = System.Math.Max(1, start);
            _length = length;
        }

        public int Count => Text.Length;
        public NoteFontClass Font { get; } = new NoteFontClass();

        public string Text
        {
            get
            {
                string whole = _note.Text();
                if (_start > whole.Length)
                    return "";
                return _length < 0 ? whole.Substring(_start - 1) : whole.Substring(_start - 1, System.Math.Min(_length, whole.Length - _start + 1));
            }
        }

        /// <summary>Puts the text before the run's first character.</summary>
        public string Insert(string String) => _note.Text(String, _start, false);
    }

    public class NoteFontClass
    {
        public object Bold { get; set; } = false;
    }
}
