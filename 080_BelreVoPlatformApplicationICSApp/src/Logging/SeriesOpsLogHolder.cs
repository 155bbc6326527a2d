namespace BelreVo.Platform.Application.ICS.Application.Logging
{
    /// <summary>
    /// A series operation as the usage log records it (logged as JSON: {"operation": "..."}).
    /// </summary>
    internal sealed class SeriesOpsLogHolder
    {
        public enum SeriesOpsJsonNames
        {
            MagnifyingGlass
        }

        public SeriesOpsLogHolder(SeriesOpsJsonNames operation)
        {
            this.operation = operation.ToString();
        }

        // Lower case, as the usage log's other operation records name their fields.
        public string operation { get; }
    }
}
