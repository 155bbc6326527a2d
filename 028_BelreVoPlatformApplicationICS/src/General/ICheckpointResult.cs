namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// This interface represents a CheckpointResult that has been generated from an async call to BeginGetCheckpoint
    /// You should call EndGetCheckpoint when you are done using this object
    /// </summary>
    public interface ICheckpointResult
    {
        /// <summary>
        /// Returns the XML representing the contents of the chart
        /// </summary>
        string CheckpointXML { get; }
    }
}
