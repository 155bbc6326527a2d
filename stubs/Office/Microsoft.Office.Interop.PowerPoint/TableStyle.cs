// Stands in for Office (PowerPoint): the style of a table, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("4C9E1B7D-6A25-4F83-B0D9-8E3A5C2F7B16")]
    public interface TableStyle
    {
        string Id { get; }
        string Name { get; }
    }

    public class TableStyleClass : TableStyle
    {
        internal TableStyleClass(string id, string name)
        {
            Id = id;
            Name = name;
        }

        public string Id { get; }
        public string Name { get; }
    }
}
