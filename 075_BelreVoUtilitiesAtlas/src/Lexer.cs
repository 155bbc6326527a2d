/*
 * Splits a string into tokens by matching the definitions against the unconsumed remainder and
 * taking the first match in collection order. Tokens flagged as ignored are dropped, and a final
 * token of type endToken with a null value is appended. Lexing is lazy, so a FormatException for
 * unmatched input surfaces only during enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Atlas
{
	public static class Lexer
	{
        public static IEnumerable<Token<T>> Lex<T>(string input, ICollection<TokenDefinition<T>> tokenDefs, T endToken)
        {
            var start = 0;
            while (start < input.Length)
            {
                var token = FindMatchingToken(input.Substring(start), tokenDefs);
                // Each definition must consume at least one character, or start never advances.
                start += token.Value.Length;
                if (!token.Ignore) yield return token;
            }

            yield return new Token<T>(null, endToken);
        }

        private static Token<T> FindMatchingToken<T>(string input, IEnumerable<TokenDefinition<T>> tokenDefs)
        {
            var matches = from tokenDef in tokenDefs select tokenDef.Match(input);
            foreach (var match in matches.Where(match => match.Item1))
            {
                return match.Item2;
            }

            throw new FormatException(string.Format("Could not match any token to input {0}", input));
        }
    }
}
