/*
 * Holds two switches read by the WordEditor constructor: whether to bind the document monitor and
 * whether to bind paint events. Both default to false.
 */
namespace BelreVo.TaskPane.Lib.Word
{
    public class WordEditorBinding
    {
        private bool _bindDocument;
        private bool _bindPaintEvents;

        public bool BindDocument { get { return _bindDocument; } set { _bindDocument = value; } }
        public bool BindPaintEvents { get { return _bindPaintEvents; } set { _bindPaintEvents = value; } }

        public WordEditorBinding() { }
    }
}
