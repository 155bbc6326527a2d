// Stands in for Office (PowerPoint): the five outline levels of a text style, and the class behind it.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("A4C8E2F1-6B37-4D59-8E0A-1F7C3B9D5E26")]
    public interface TextStyleLevels
    {
        int Count { get; }

        /// <summary>A level, 1 to 5.</summary>
        [IndexerName("_Default")]
        TextStyleLevel this[int Level] { get; }
    }

    public class TextStyleLevelsClass : TextStyleLevels
    {
        private readonly TextStyleLevelClass[] _levels = new TextStyleLevelClass[5];

        internal TextStyleLevelsClass(float first, float smallest)
        {
            for (int i = 0; i < _levels.Length; i++)
                _levels[i] = new TextStyleLevelClass(Math.Max(smallest, first - 4 * i), i + 1);
        }

        public int Count => _levels.Length;

        [IndexerName("_Default")]
        public TextStyleLevel this[int Level] => Level >= 1 && Level <= Count ? _levels[Level - 1] : throw new COMException("No text style level " + Level + ".");
    }
}
