/*
 * Runs a table-driven LL(1) parse over the lexer's token stream and yields each token once it
 * matches the expected symbol on top of the stack, so the output is the input tokens in order,
 * checked against the grammar. parseTable maps a stack symbol and a lookahead token type to the
 * symbols that replace it. A missing entry raises FormatException during enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Utilities.Atlas
{
	public static class Parser
	{
        public static IEnumerable<Token<TTokenEnum>> Parse<TTokenEnum>(string formula, TTokenEnum startToken, TTokenEnum endToken, ICollection<TokenDefinition<TTokenEnum>> tokenDefs, Dictionary<TTokenEnum, Dictionary<TTokenEnum, List<TTokenEnum>>> parseTable)
            where TTokenEnum : struct
        {
            var stack = new Stack<TTokenEnum>();
            // endToken sits beneath the start symbol so that the lexer's closing end token matches
            // it last and empties the stack.
            stack.Push(endToken);
            stack.Push(startToken);

            foreach (var token in Lexer.Lex(formula, tokenDefs, endToken))
            {
                var current = stack.Peek();
                // Expands the symbol on top of the stack until it equals the lookahead type. A
                // rule with no symbols just pops it.
                while (!token.Type.Equals(current))
                {
                    var rule = GetRule(current, token.Type, parseTable);
                    ApplyRule(stack, rule);
                    current = stack.Peek();
                }

                stack.Pop();
                yield return token;
            }
        }

        private static IEnumerable<TTokenEnum> GetRule<TTokenEnum>(TTokenEnum stackToken, TTokenEnum inputToken, Dictionary<TTokenEnum, Dictionary<TTokenEnum, List<TTokenEnum>>> parseTable)
        {
            if (!parseTable.ContainsKey(stackToken))
            {
                throw new FormatException(string.Format("Unexpected token {0}, expected {1}", inputToken, stackToken));
            }

            var symbols = parseTable[stackToken];
            if (!symbols.ContainsKey(inputToken))
            {
                throw new FormatException(string.Format("Unexpected token {0}, expected {1}", inputToken, string.Join(",", symbols.Keys)));
            }

            return symbols[inputToken];
        }

        private static void ApplyRule<TTokenEnum>(Stack<TTokenEnum> stack, IEnumerable<TTokenEnum> rule)
        {
            stack.Pop();

            // Pushing in reverse leaves the rule's first symbol on top. For a rule [A, B, C], C, B
            // and A are pushed in that order, so A is matched next.
            foreach (var symbol in rule.Reverse())
            {
                stack.Push(symbol);
            }
        }
    }
}
