using System;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// Asks the handler to bring the document up to date with what is shown, before it is saved.
    /// </summary>
    public class UpdateDocumentEventArgs<T> : EventArgs
    {
        public UpdateDocumentEventArgs(T document)
        {
            Document = document;
        }

        public T Document { get; }
    }
}
