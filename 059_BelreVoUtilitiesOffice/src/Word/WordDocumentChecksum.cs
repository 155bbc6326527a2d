using System.Security.Cryptography;
using System.Text;
using Microsoft.Office.Interop.Word;

namespace BelreVo.Utilities.Office.Word
{
    /// <summary>
    /// This class will calculate the document's checksum.
    /// </summary>
    public class WordDocumentChecksum
    {
        /// <returns>The  document's checksum, using 
        /// the algorithm from powerpoint application.
        /// If you end up needing to get the document's checksum
        /// from the wordApp.Application object, then the 
        /// algorithms will need to be different.</returns>
        public static string Calc(Document document)
        {
            // Null input and a null range both give null; callers treat null as having no hash.
            if (document == null)
            {
                return null;
            }

            // The cast goes through _Document so that Range resolves to the method and not to an
            // event of the same name on the coclass.
            Microsoft.Office.Interop.Word._Document document1 = document;

            // calc MD5 hash over the text of the document's range.

            object missing = System.Reflection.Missing.Value;
            // Both bounds missing selects the whole main text story.
            Microsoft.Office.Interop.Word.Range wordRange = document1.Range(ref missing, ref missing);
            if (wordRange == null)
            {
                return null;
            }
            MD5 md5 = new MD5CryptoServiceProvider();
            StringBuilder builder = new StringBuilder();
            builder.Append(wordRange.Text);
            md5.Initialize();
            // The UTF-8 encoder keeps every character distinct, so edits that only swap
            // one non-ASCII character for another change the hash.
            byte[] data = UTF8Encoding.UTF8.GetBytes(builder.ToString());
            byte[] hash = md5.ComputeHash(data);

            StringBuilder sb = new StringBuilder();
            // Each of the 16 MD5 bytes becomes two lowercase hex digits, giving a 32-character
            // string.
            foreach (byte b in hash)
            {
                // "x2" means format as 2 byte hex value.
                sb.Append(b.ToString("x2"));
            }

            // need to encode the checksum as a string.
            string hashString = sb.ToString();

            md5.Clear();
            return hashString;
        }
    }
}
