/*
 * Finds proper-noun phrases in a word stream by mapping each word to a one-character grammar class
 * and running a regex over the resulting class string. ClassifyWord tests a word against the
 * classes of the shared language reference in their configured order, BuildClassificationString
 * emits one class character per word, and Process maps each regex match back to the words it
 * covers and rebuilds their text. The language reference is fetched on first use and held in a
 * static field shared by all instances.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.OutlookMain.Interfaces;
using System.Collections.Generic;
using System.Text;
using System.Text.RegularExpressions;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using TextRange = BelreVo.TaskPane.Panes.OutlookMain.Models.TextRange;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public class EnglishNounIdentifier : NounIdentifier
    {
        private static INaturalLanguageReference _reference;
        /// <summary>
        /// Class character for words that match no class; it keeps the class string at exactly one
        /// character per word, so string positions equal word indices.
        /// </summary>
        private const char NotAWord = ' ';

        private static char ClassifyWord(string symbol)
        {
            if (symbol == null) return NotAWord;

            var lower_symbol = symbol.ToLower();

            foreach ( var classId in _reference.NounGrammarRules.EvaluationOrder )
            {
                if ( _reference.NounGrammarRules.Classes.ContainsKey( classId ) )
                {
                    var grammarClass = _reference.NounGrammarRules.Classes[ classId ];

                    // The first class in EvaluationOrder whose regex or word set accepts the word
                    // wins, so that order settles ties; ForceLowercase picks the lowercased copy
                    // for both tests.
                    if ( grammarClass.MatchRegex != null && Regex.IsMatch( grammarClass.ForceLowercase ? lower_symbol : symbol,
                             grammarClass.MatchRegex ) )
                        return classId;

                    if ( grammarClass.WordSet != null && _reference.WordSets.ContainsKey( grammarClass.WordSet ) && _reference.WordSets[ grammarClass.WordSet ].Contains( grammarClass.ForceLowercase ? lower_symbol : symbol ) )
                        return classId;
                }
            }

            return NotAWord;
        }

        private static string BuildClassificationString(IList<TextRange> wordList)
        {
            var sb = new StringBuilder(wordList.Count);

            foreach (var w in wordList)
            {
                sb.Append(ClassifyWord(w.Contents));
            }

            return sb.ToString();
        }

        public override IList<TextRange> Process(WordStream words)
        {
            // A failed fetch leaves the field null, so the next call tries again; returning null
            // tells the caller no nouns can be identified.
            if ( _reference == null )
            {
                _reference = NaturalLanguageReferenceFactory.FetchLanguageReference();

                if ( _reference == null )
                {
                    return null;
                }
            }

            if ( _reference.NounGrammarRules == null )
            {
                return null;
            }

            var results = new List<TextRange>();
            var wordRange = words.Entries;
            var classifiedText = BuildClassificationString(wordRange);
            
            var sb = new StringBuilder();

            // Example: if four words classify as P, P, space, P and the rule matches runs of P,
            // the matches sit at index 0 length 2 and index 3 length 1, which are word indices.
            var properNounMatches = Regex.Matches(classifiedText, _reference.NounGrammarRules.ProperNounRegex);

            foreach(Match m in properNounMatches)
            {
                sb.Clear();

                var lastIndex = -1;
                var i = m.Index;
                var max = i + m.Length;

                for ( ; i < max; i++ )
                {
                    var wr = wordRange[i];

                    // Gaps become that many spaces; a word ending at 14 followed by one starting
                    // at 16 adds two, so Length spans the original text from the first word to the
                    // last.
                    if ( lastIndex >= 0 && lastIndex < wr.Index )
                        sb.Append( ' ', wr.Index - lastIndex );

                    sb.Append( wr.Contents );
                    lastIndex = wr.Index + wr.Contents.Length;
                }

                var matchRange = new TextRange
                {
                    Contents = sb.ToString(),
                    Index = wordRange[m.Index].Index,
                    Length = sb.Length,
                };

                results.Add( matchRange );
            }

            return results;
        }
    }
}
