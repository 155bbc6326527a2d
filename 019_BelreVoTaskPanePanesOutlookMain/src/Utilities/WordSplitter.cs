/*
 * Splits text into an index-ordered stream of tokens using the patterns of the current language
 * reference. Word matches come first, and initial matches replace any word starting at the same
 * index. Parenthesis matches and U+001E characters become marker ranges with null contents and
 * length -1. All are keyed by start index and finally sorted. Returns null when no language
 * reference is available.
 */
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using System.Collections.Generic;
using System.Text.RegularExpressions;


namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public class WordSplitter
    {
        public static WordStream? Process(string text)
        {
            var langRef = NaturalLanguageReferenceFactory.FetchLanguageReference();
            if (langRef == null)
            {
                return null;
            }

            IDictionary<int, TextRange> wordRanges = new Dictionary<int, TextRange>();
            foreach (Match match in Regex.Matches(text, langRef.WordRegex))
            {
                var textRange = new TextRange
                {
                    Contents = match.Value,
                    Index = match.Index,
                    Length = match.Length
                };
                wordRanges.Add(match.Index, textRange);
            }

            foreach (Match match in Regex.Matches(text, langRef.InitialRegex))
            {
                // Trailing whitespace is trimmed so the range covers only the initial itself.
                var trimEnd = match.Value.TrimEnd();
                var textRange = new TextRange
                {
                    Contents = trimEnd,
                    Index = match.Index,
                    Length = trimEnd.Length
                };
                if (wordRanges.ContainsKey(match.Index))
                {
                    wordRanges.Remove(match.Index);
                }

                wordRanges.Add(match.Index, textRange);
            }

            foreach (Match match in Regex.Matches(text, langRef.ParenthesesRegex))
            {
                // Markers share the index keying, so a parenthesis match starting where a word or
                // initial already starts makes Add throw ArgumentException.
                wordRanges.Add(match.Index, new TextRange { Contents = null, Index = match.Index, Length = -1 });
            }

            // The reference is released only after all three patterns have been applied.
            NaturalLanguageReferenceFactory.ReleaseLanguageReference(langRef);

            int idx, indexOffset;
            for (indexOffset = 0, idx = 0; idx < text.Length && indexOffset > -1; idx = indexOffset + 1)
            {
                // Each U+001E found adds a marker at its own index; the scan resumes one past it
                // and stops at the first miss.
                indexOffset = text.IndexOf('\u001e', idx);
                if (indexOffset == -1)
                {
                    break;
                }

                wordRanges.Add(indexOffset, new TextRange { Contents = null, Index = indexOffset, Length = -1 });
            }

            var idxKeys = new List<int>(wordRanges.Keys);
            idxKeys.Sort();
            var finalRanges = new List<TextRange>(idxKeys.Count);
            foreach (var rangeIdx in idxKeys)
            {
                finalRanges.Add(wordRanges[rangeIdx]);
            }

            return new WordStream(finalRanges);
        }
    }
}
