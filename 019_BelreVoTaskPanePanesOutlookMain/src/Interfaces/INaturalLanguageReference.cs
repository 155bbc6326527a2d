/*
 * Read-only contracts for language reference data: regular expressions for tickers, words,
 * initials, parentheses and proper nouns, named word sets, and noun grammar rules. Those rules key
 * single-character classifications, each with a regex, a word set and a lowercase flag, and list
 * them in an evaluation order.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.Interfaces {
	using System.Collections.Generic;

	public interface INaturalLanguageReference {
		string TickerRegex { get; }
		ISet<string> NonTickerWordSets { get; }
		string WordRegex { get; }
		string InitialRegex { get; }
		string ParenthesesRegex { get; }
		IDictionary<string, ISet<string>> WordSets { get; }
		INounGrammarRules NounGrammarRules { get; }
	}

	public interface INounGrammarClassification {
		char Token { get; }
		string MatchRegex { get; }
		string WordSet { get; }
		bool ForceLowercase { get; }
	}

	public interface INounGrammarRules {
		IList<char> EvaluationOrder { get; }
		IDictionary<char, INounGrammarClassification> Classes { get; }
		string ProperNounRegex { get; }
	}
}
