// Stands in for Office (Excel): a workbook's cell styles, by name, and the classes behind them. A workbook
// starts with the built-in Normal style.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("8C1F4B27-6E3A-4D95-B0C2-9A7E5D13F846")]
    public interface Styles : IEnumerable
    {
        int Count { get; }

        /// <summary>A style by name; a name that none has throws, as in Excel.</summary>
        [IndexerName("_Default")]
        Style this[object Index] { get; }

        Style Add(string Name, [Optional] object BasedOn);
    }

    public class StyleClass : Style
    {
        internal StyleClass(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }

    public class StylesClass : Styles
    {
        private readonly List<StyleClass> _styles = new List<StyleClass> { new StyleClass("Normal") };

        public int Count => _styles.Count;

        [IndexerName("_Default")]
        public Style this[object Index]
        {
            get
            {
                var name = A1.Given(Index) as string;
                return _styles.Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
                       ?? (A1.Given(Index) is int i && i >= 1 && i <= _styles.Count ? _styles[i - 1] : null)
                       ?? throw A1.Error("No style " + Index + ".");
            }
        }

        public Style Add(string Name, [Optional] object BasedOn)
        {
            if (_styles.Exists(s => string.Equals(s.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw A1.Error("A style named " + Name + " already exists.");
            var style = new StyleClass(Name);
            _styles.Add(style);
            return style;
        }

        public IEnumerator GetEnumerator() => _styles.GetEnumerator();
    }
}
