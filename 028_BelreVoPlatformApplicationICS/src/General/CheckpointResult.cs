using System;

namespace BelreVo.Platform.Application.ICS.General
{
    /// <summary>
    /// Container for chart call checkpoint results.
    /// </summary>
    public class CheckpointResult : ICheckpointResult
    {
        private bool _checkpointXMLSet = false;

        /// <summary>
        /// The XML the checkpoint recorded.
        /// </summary>
        /// <exception cref="InvalidOperationException">Checkpoint has not ended.</exception>
        public string CheckpointXML
        {
            get
            {
                // Reading before the first set throws, even though the backing field starts as an
                // empty string; any set, including to null, counts as ended.
                if(!_checkpointXMLSet)
                {
                    throw new InvalidOperationException("Tried to get the checkpoint results before ending the checkpoint");
                }
                return _checkpointXML;
            }
            set
            {
                _checkpointXMLSet = true;
                _checkpointXML = value;
            }
        }

        private string _checkpointXML = string.Empty;
    }
}
