namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// An interface for sending formatted data to the clipboard
    /// </summary>
    public interface ClipboardDataWriter
    {
        /// <summary>
        /// Writes the data provided to the clipboard
        /// </summary>
        /// <param name="data">content which can be placed into the clipboard. Should be a string that represents a 
        /// JSON map that looks like {"format": "someformatname", "data" : "somedata"} </param>
        void Write(string data);
    }
}
