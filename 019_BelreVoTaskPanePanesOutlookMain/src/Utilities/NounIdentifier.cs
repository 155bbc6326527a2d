/*
 * Base for noun finders: Process returns the word stream's text ranges judged to be nouns.
 */
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.OutlookMain.Models;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    public abstract class NounIdentifier
    {
        public abstract IList<TextRange> Process(WordStream words);
    }
}
