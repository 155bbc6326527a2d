/*
 * Splits a raw template key at its last '/' into a category and a filename, then takes the
 * extension from the filename; for "a/b/c.xlsx" the category is "a/b", the filename "c.xlsx" and
 * the extension ".xlsx".
 */
using System.IO;

namespace BelreVo.TemplateLibrary
{
    /*
     * Unique key for a template in the library. Made of its filename and category
     */
    internal class TemplateKey
    {
        public const char CategoriesSeparator = '/';
        public string RawKey { get; private set;  }
        public string Filename { get; private set; }
        public string Category { get; private set; }
        public string Extension { get; private set; }

        public bool IsValid => !string.IsNullOrWhiteSpace(RawKey);

        public TemplateKey(string rawKey)
        {
            RawKey = rawKey;
            var (category, filename) = Utilities.SplitFromLast(RawKey, CategoriesSeparator.ToString());
            Category = category;
            Filename = filename;
            // Without a separator SplitFromLast puts the whole key first, so it moves into
            // Filename and Category empties; a trailing slash, as in "a/", likewise gives filename
            // "a".
            if (string.IsNullOrWhiteSpace(Filename))
            {
                Filename = Category;
                Category = "";
            }
            Extension = Path.GetExtension(Filename);
        }
    }
}
