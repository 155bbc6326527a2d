/*
 * Immutable lexer token that holds the matched text, its type, and whether the lexer drops it.
 * Equality compares all three.
 */
using System;

namespace BelreVo.Utilities.Atlas
{
	public class Token<T> : IEquatable<Token<T>>
	{
        public string Value { get; private set; }
        public T Type { get; private set; }
        public bool Ignore { get; private set; }

        public Token(string value, T type, bool ignore = false)
        {
            Value = value;
            Type = type;
            Ignore = ignore;
        }

        public bool Equals(Token<T> other)
        {
            // Value uses string ==, so two null values, as in end tokens, compare equal.
            return Value == other.Value && Type.Equals(other.Type) && Ignore == other.Ignore;
        }

        public override bool Equals(object obj)
        {
            var token = obj as Token<T>;
            return token != null && Equals(token);
        }
	}
}
