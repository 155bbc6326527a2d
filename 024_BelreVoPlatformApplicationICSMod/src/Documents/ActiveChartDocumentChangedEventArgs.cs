using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Documents
{
    /// <summary>
    /// The active chart document changed from OldValue to NewValue through a new, open or save.
    /// </summary>
    public class ActiveChartDocumentChangedEventArgs : ValueChangedEventArgs<ChartDocument>
    {
        public ActiveChartDocumentChangedEventArgs(ChartDocument oldValue, ChartDocument newValue, DocumentOperation documentOperation)
            : base(oldValue, newValue)
        {
            DocumentOperation = documentOperation;
        }

        public DocumentOperation DocumentOperation { get; }
    }
}
