using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Evaluates an argument's EnabledOn or VisibleOn condition against the values of its master
    /// arguments. A condition is alternatives separated by '|', each one terms separated by '&amp;';
    /// a term is a value, several values separated by ',', or '*' (anything), and holds when one
    /// of the master values is one of its values (any case); '!' before a term negates it. So "D,W"
    /// holds when a master is D or W, "!Q" when none is Q, and "!*" never.
    /// </summary>
    public static class BooleanEvaluator
    {
        public static bool Evaluate(string condition, List<string> masterValues)
        {
            if (string.IsNullOrWhiteSpace(condition))
            {
                return true;
            }

            return condition.Split('|').Any(alternative => alternative.Split('&').All(term => EvaluateTerm(term.Trim(), masterValues)));
        }

        private static bool EvaluateTerm(string term, List<string> masterValues)
        {
            bool negated = term.StartsWith("!", StringComparison.Ordinal);
            if (negated)
            {
                term = term.Substring(1).Trim();
            }

            bool holds = term == "*" ||
                         term.Split(',').Select(value => value.Trim())
                             .Any(value => masterValues != null && masterValues.Any(master => string.Equals(master?.Trim(), value, StringComparison.OrdinalIgnoreCase)));
            return holds != negated;
        }
    }
}
