/*
 * Pairs a token type with a regular expression and turns a match at the start of the text into a
 * Token that carries the definition's ignore flag.
 */
using System;
using System.Text.RegularExpressions;

namespace BelreVo.Utilities.Atlas
{
	public class TokenDefinition<TTokenEnum>
	{
        public TTokenEnum Type { get; private set; }

        private readonly Regex _regex;
        private readonly bool _ignore;

        public TokenDefinition(string regex, TTokenEnum type, bool ignore = false, RegexOptions regexOptions = RegexOptions.None)
        {
            // The "^" prefix anchors the pattern at the start of the remaining input, so "[0-9]+"
            // matches "12" in "12+3" but nothing in "a12".
            _regex = new Regex(string.Format("^{0}", regex), regexOptions);
            Type = type;
            _ignore = ignore;
        }

        /// <summary>
        /// On no match this returns (false, null), and the lexer filters on the first item.
        /// </summary>
        public Tuple<bool, Token<TTokenEnum>> Match(string text)
        {
            var m = _regex.Match(text);
            var token = m.Success ? new Token<TTokenEnum>(m.Value, Type, _ignore) : null;
            return Tuple.Create(m.Success, token);
        }
	}
}
