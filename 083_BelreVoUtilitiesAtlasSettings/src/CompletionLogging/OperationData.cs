namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    using System;
    using Newtonsoft.Json;

    /// <summary>
    /// This class contains the pieces of data that we store with a new open operation.
    /// </summary>
    [JsonObject]
    public class OperationData
    {
        private string _name;
        /// <summary>
        /// The field default is DateTime.MinValue until a caller sets it.
        /// </summary>
        public DateTime StartTime = new DateTime();
        public bool IsOnMainThread = false;
        public string OperationId;

        public string CoiComponentProgId { get; private set; }

        public string ActionId { get; private set; }

        /// <summary>
        /// Null means still running. MarkCompleted sets it exactly once.
        /// </summary>
        public int? DurationInMs { get; protected set; }

        public string Name {
            get => _name;
            set {
                _name = value;
                // The name must not be null, because Split would throw on it.
                OperationData.SplitOperationName(_name, out string actionId, out string coiComponentProgId);
                ActionId = actionId;
                CoiComponentProgId = coiComponentProgId;
            }
        }

        public const int UnknownLevel = -1;

        /// <summary>
        /// Contains the nest level of the operation - if there are multiple steps, this will progressively rise.
        /// </summary>
        public int Level = OperationData.UnknownLevel;

        public void MarkCompleted()
        {
            // A second call throws, so the first duration cannot be overwritten.
            if (this.DurationInMs != null)
            {
                throw new InvalidOperationException("Operation already completed");
            }
            // Rounded to whole milliseconds. For example, 12.6 ms is stored as 13.
            this.DurationInMs = (int)Math.Round((DateTime.Now - this.StartTime).TotalMilliseconds);
        }

        public static void SplitOperationName(string operationName, out string actionId, out string progId)
        {
            var split = operationName.Split('|');
            actionId = split[0];
            // Example: "A|B|C" gives actionId "A" and progId "B". Anything after a second '|' is
            // ignored.
            progId = (split.Length > 1) ? split[1] : null;
        }
    }
}
