using System;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// Event arguments class for the content change event.
    /// </summary>
    public class WordEditorContentChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Holds the hash computed after the change, as produced by WordDocumentChecksum.Calc.
        /// </summary>
        private readonly string _checkSum;
        /// <returns>The checksum of the document.</returns>
        public string CheckSum
        {
            get { return _checkSum; }
        }

        /// <summary>
        /// Constructor for WordEditorContentChangedEventArgs..
        /// </summary>
        /// <param name="checkSum">The document's checksum.</param>
        public WordEditorContentChangedEventArgs(string checkSum)
        {
            _checkSum = checkSum;
        }
    }
}
