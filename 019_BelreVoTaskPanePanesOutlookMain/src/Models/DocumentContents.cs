using System;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.TaskPane.Panes.OutlookMain.Models
{
    /// <summary>
    /// Contents of a document
    /// </summary>
    public class DocumentContents
    {
        private readonly string _docID;
        private readonly string _text;

        /// <summary>
        /// Document ID
        /// </summary>
        public string DocID
        {
            get
            {
                return _docID;
            }
        }

        /// <summary>
        /// Document text
        /// </summary>
        public string Text
        {
            get
            {
                return _text;
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="docID">Document ID</param>
        /// <param name="text">Document text</param>
        public DocumentContents(string docID, string text)
        {
            _docID = docID;
            _text = text;
        }

        /// <summary>
        /// Returns the hash code for this model
        /// </summary>
        /// <returns>Hash code</returns>
        [SuppressMessage("Microsoft.Usage", "CA2303:DoNotHardcodeLocaleSpecificStrings", Justification = "No localization needed for hash codes")]
        public override int GetHashCode()
        {
            // Starts from 31 so a document with both fields null still hashes to a fixed nonzero
            // value.
            int hash = 31;

            if (_docID != null)
            {
                // Multiplying folds the ID in, and the text is then added, so equal pairs always
                // give equal hashes.
                hash *= _docID.GetHashCode();
            }

            if (_text != null)
            {
                hash += _text.GetHashCode();
            }

            return hash;
        }

        /// <summary>
        /// Tests if a given object is equal to this object
        /// </summary>
        /// <param name="obj">Object to test</param>
        /// <returns>True iff the given object is equal to this object</returns>
        public override bool Equals(object obj)
        {
            // null objects are not equal
            if (obj == null || GetType() != obj.GetType())
            {
                return false;
            }

            // Reference check after the type check lets the same instance return early without
            // comparing fields.
            if (obj == this)
            {
                return true;
            }

            DocumentContents otherDoc = obj as DocumentContents;
            
            // null objects are not equal
            if (otherDoc == null)
            {
                return false;
            }

            // Two null IDs count as equal; a null on only one side makes the documents unequal.
            if (otherDoc._docID != null)
            {
                if (_docID == null)
                {
                    return false;
                }

                if (!_docID.Equals(otherDoc._docID))
                {
                    return false;
                }
            }
            else if (_docID != null)
            {
                return false;
            }

            // Text follows the same rule as the ID: both null is a match, one null is not,
            // otherwise ordinal string equality.
            if (otherDoc._text != null)
            {
                if (_text == null)
                {
                    return false;
                }

                if (!_text.Equals(otherDoc._text))
                {
                    return false;
                }
            }
            else if (_text != null)
            {
                return false;
            }

            return true;
        }
    }
}
