// Stands in for Office (Word): a document's variables (names with text values kept in the document), and the classes behind them.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// Keeps a document's variables in one list, in the order they were added. Names are matched
    /// without regard to case, both when looking one up and when checking for a duplicate on Add.
    /// Each variable holds that same list and removes itself from it on Delete.
    /// </summary>
    [ComImport, Guid("FF576B87-EA74-4E02-848C-4BD267476748")]
    public interface Variable
    {
        string Name { get; }
        string Value { get; set; }
        void Delete();
    }

    [ComImport, Guid("B716AD12-AE63-4AC0-BD49-EEA284E52E2C")]
    public interface Variables : IEnumerable
    {
        int Count { get; }

        /// <summary>A variable by its name or 1-based position; an unknown one fails, as in Word.</summary>
        [IndexerName("_Default")]
        Variable this[object Index] { get; }

        /// <summary>A new variable; a name already held fails, as in Word.</summary>
        Variable Add(string Name, [Optional] object Value);
    }

    public class VariableClass : Variable
    {
        private readonly List<VariableClass> _list;

        internal VariableClass(List<VariableClass> list, string name, string value)
        {
            _list = list;
            Name = name;
            Value = value;
        }

        public string Name { get; }
        public string Value { get; set; }
        public void Delete() => _list.Remove(this);
    }

    public class VariablesClass : Variables
    {
        private readonly List<VariableClass> _list = new List<VariableClass>();

        public int Count => _list.Count;

        [IndexerName("_Default")]
        public Variable this[object Index]
        {
            get
            {
                if (Index is string name)
                    return _list.Find(v => string.Equals(v.Name, name, System.StringComparison.OrdinalIgnoreCase)) ?? throw new COMException("The variable " + name + " does not exist.");
                int at = System.Convert.ToInt32(Index);
                return at >= 1 && at <= _list.Count ? _list[at - 1] : throw new COMException("No variable " + at + ".");
            }
        }

        public Variable Add(string Name, [Optional] object Value)
        {
            if (_list.Exists(v => string.Equals(v.Name, Name, System.StringComparison.OrdinalIgnoreCase)))
                throw new COMException("The variable " + Name + " already exists.");
            var variable = new VariableClass(_list, Name, Value == null || Value is System.Reflection.Missing ? "" : System.Convert.ToString(Value));
            _list.Add(variable);
            return variable;
        }

        public IEnumerator GetEnumerator() => _list.ToArray().GetEnumerator();
    }
}
