/*
 * Copies string tags onto a presentation and reads them back into a dictionary, working directly
 * on the presentation's Tags collection without any lookup of its own. Any failure while adding is
 * rethrown as PowerPointAddTagFailedException, which carries the presentation name.
 */
using System.Collections.Generic;

using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint
{
    /// <inheritdoc />
    public class PresentationTagger : IPresentationTagger
    {
        /// <inheritdoc />
        public void AddPresentationTags(Presentation presentation, IReadOnlyDictionary<string, string> tags)
        {
            // Tags added before a failing one stay on the presentation; the loop does not roll
            // them back.
            try
            {
                foreach (var tag in tags)
                {
                    presentation.Tags.Add(tag.Key, tag.Value);
                }
            }
            catch (System.Exception e)
            {
                throw new PowerPointAddTagFailedException($"Error adding tags to presentation ({presentation.Name})", e);
            }
        }

        /// <inheritdoc />
        public IReadOnlyDictionary<string, string> GetPresentationTags(Presentation presentation)
        {
            var tags = new Dictionary<string, string>();
            for (var i = 1; i <= presentation.Tags.Count; i++) // Tag.Name and Tag.Value are 1 index based.
            {
                var name = presentation.Tags.Name(i);
                var value = presentation.Tags.Value(i);

                // Indexer assignment keeps the last value when a name repeats, where Add would
                // throw.
                tags[name] = value;
            }

            return tags;
        }
    }
}
