/*
 * Classifies HTML tokens as tag delimiters, equal signs, names, atoms, text, comments or end of
 * input, visible only inside this assembly.
 */
using System.Diagnostics.CodeAnalysis;

namespace RMSContribution.Html
{
    internal enum HtmlTokenType
    {
        OpeningTagStart,
        ClosingTagStart,
        TagEnd,
        EmptyTagEnd,
        EqualSign,
        Name,
        Atom,
        Text,
        Comment,
        EOF
    }
}
