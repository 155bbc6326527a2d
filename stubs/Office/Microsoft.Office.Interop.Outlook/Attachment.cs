// Stands in for Office (Outlook): the files attached to an item, and the classes behind them. An attachment
// keeps the bytes of the file it was added from.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("7F49B2D0-1C83-4E6A-95B7-3D0A8E2F6C51")]
    public interface Attachment
    {
        int Index { get; }
        string FileName { get; }
        string DisplayName { get; set; }
        int Position { get; set; }
        OlAttachmentType Type { get; }
        PropertyAccessor PropertyAccessor { get; }
        void SaveAsFile(string Path);
        void Delete();
    }

    [ComImport, Guid("B6E0C3A9-48F1-4D27-A05E-9C1D7B3F8E24")]
    public interface Attachments : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Attachment this[object Index] { get; }

        /// <summary>Attaches a file by its path.</summary>
        Attachment Add(object Source, [Optional] object Type, [Optional] object Position, [Optional] object DisplayName);

        void Remove(int Index);
    }

    public class AttachmentClass : Attachment
    {
        private readonly AttachmentsClass _owner;
        private readonly byte[] _content;

        internal AttachmentClass(AttachmentsClass owner, string fileName, byte[] content, OlAttachmentType type, int position, string displayName)
        {
            _owner = owner;
            _content = content;
            FileName = fileName;
            Type = type;
            Position = position;
            DisplayName = displayName ?? fileName;
        }

        public int Index => _owner.List.IndexOf(this) + 1;
        public string FileName { get; }
        public string DisplayName { get; set; }
        public int Position { get; set; }
        public OlAttachmentType Type { get; }
        public PropertyAccessor PropertyAccessor { get; } = new PropertyAccessorClass();

        public void SaveAsFile(string Path) => File.WriteAllBytes(Path, _content);

        public void Delete() => _owner.List.Remove(this);
    }

    public class AttachmentsClass : Attachments
    {
        internal readonly List<AttachmentClass> List = new List<AttachmentClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Attachment this[object Index] => Index is int i && i >= 1 && i <= List.Count ? List[i - 1] : throw new COMException("No attachment " + Index + ".");

        public Attachment Add(object Source, [Optional] object Type, [Optional] object Position, [Optional] object DisplayName)
        {
            // Only a file path works here: an Outlook item passed as Source becomes its type name,
            // finds no such file and throws, where Outlook attaches the item itself.
            string path = Convert.ToString(Source);
            if (!File.Exists(path))
                throw new COMException("Cannot find this file. Verify the path and file name are correct.");
            var type = Type is OlAttachmentType given ? given : OlAttachmentType.olByValue;
            int position = Position is int at ? at : 1;
            var attachment = new AttachmentClass(this, System.IO.Path.GetFileName(path), File.ReadAllBytes(path), type, position, DisplayName as string);
            List.Add(attachment);
            return attachment;
        }

        public void Remove(int Index)
        {
            if (Index < 1 || Index > List.Count)
                throw new COMException("No attachment " + Index + ".");
            List.RemoveAt(Index - 1);
        }

        public IEnumerator GetEnumerator() => List.ToArray().GetEnumerator();
    }
}
