using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace RtdServer.TopicFactory
{
    /// <summary>
    /// These classes will convert a string into a proper set of commands, using the rules for the pa-excel
    /// plugin. This contains the grammar for the RTP "=FL(fqlquery,params)" as well as the grammar for the Edit
    /// Configuration (EC) supported formulas, "=EC_P(Indicator, Params)".
    /// </summary>
    public static class EcParser
    {
        /// <summary>
        /// Used in defining parse-table below. ExpectingFormula states refer to something like SYMBOL.INDIC,
        /// ExpectingParameter referes to additional parameteres like ,"USD",LC,PR
        /// </summary>
        private enum ParseState
        {
            ExpectingFormulaFirst,
            ExpectingFormulaSeparator,
            ExpectingFormulaSecond,
            ExpectingUnderscore,
            ExpectingParameter
        }

        private enum Symbols
        {
            TS_Symbol,   // Everything except underscores and spaces.
            TS_Underscore, // We discard the underscores.
            TS_Space,    // These are simply discarded during parsing, used for ignoring leading and training spaces.
            TS_End,      // Used for checking for end of statement.
            S_S,        // Start of the EC-formula - ie =EC_.
            S_E,        // The main body of the function, a symbol followed by several parameters.
            S_P,        // One or more parameters.
        }

        /// <summary>
        /// Tokens for EC formulas: runs of non-underscore, non-space text, a single underscore, or
        /// a single whitespace character.
        /// </summary>
        private static readonly TokenDefinition<Symbols>[] Tokens = new TokenDefinition<Symbols>[]
        {
            new TokenDefinition<Symbols>(@"[^_\s]+", Symbols.TS_Symbol),  // Split on everything not space or underscore.
            new TokenDefinition<Symbols>(@"_", Symbols.TS_Underscore),
            new TokenDefinition<Symbols>(@"\s", Symbols.TS_Space, true),
        };

        /// <summary>
        /// Grammar: S_S reads the symbol, underscore and second symbol that make the formula name;
        /// S_E repeats underscore-then-parameter until the end.
        /// </summary>
        private static readonly Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>> ParseTable =
            new Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>>
            {
                {
                    Symbols.S_S,
                    new Dictionary<Symbols, List<Symbols>>
                    {
                        // We ignore the first underscore.
                        {Symbols.TS_Symbol, new List<Symbols>{Symbols.TS_Symbol, Symbols.TS_Underscore, Symbols.TS_Symbol, Symbols.S_E}}
                    }
                },
                {
                    Symbols.S_E,
                    new Dictionary<Symbols, List<Symbols>>
                    {
                        {Symbols.TS_End, new List<Symbols>()},
                        {Symbols.TS_Underscore, new List<Symbols>{Symbols.TS_Underscore, Symbols.S_P, Symbols.S_E}} // Assume S_P starts will Underscore
                    }
                },
                {
                    Symbols.S_P,
                    new Dictionary<Symbols, List<Symbols>>
                    {
                        {Symbols.TS_End, new List<Symbols>()},
                        {Symbols.TS_Underscore, new List<Symbols>()},
                        {Symbols.TS_Symbol, new List<Symbols>{Symbols.TS_Symbol}}
                    }
                }
            };

        /// <summary>
        /// Splits an EC formula on underscores: the first two symbols join as the name and the rest
        /// become parameters. Two underscores in a row produce an empty parameter.
        /// </summary>
        public static Tuple<string, string[]> ParseFormula(string input)
        {
            // The two components that comprise our "symbol".  The [0] String element in the tuple.
            ParseState state = ParseState.ExpectingFormulaFirst;
            string formula = null;

            // A collection of strings containing the command's parameters.
            var final = new List<string>();

            foreach (var token in Parser.Parse(input, Symbols.S_S, Symbols.TS_End, Tokens, ParseTable))
            {
                switch (state)
                {
                    case ParseState.ExpectingFormulaFirst:
                        formula = token.Value;
                        state = ParseState.ExpectingFormulaSeparator;
                        break;
                    // The underscore between the two name parts is skipped here and re-inserted by
                    // the format below.
                    case ParseState.ExpectingFormulaSeparator:
                        state = ParseState.ExpectingFormulaSecond;
                        break;
                    case ParseState.ExpectingFormulaSecond:
                        formula = string.Format("{0}_{1}", formula, token.Value);
                        state = ParseState.ExpectingUnderscore;
                        break;
                    case ParseState.ExpectingParameter:
                        if (token.Type == Symbols.TS_Symbol)
                        {
                            final.Add(token.Value);
                            state = ParseState.ExpectingUnderscore;
                        }
                        else
                        {
                            // An underscore where a parameter was expected means the parameter was
                            // empty.
                            final.Add(string.Empty);
                            state = ParseState.ExpectingParameter;
                        }
                        break;
                    // After the name or a parameter, the next token is the separating underscore,
                    // which is dropped.
                    case ParseState.ExpectingUnderscore:
                        state = ParseState.ExpectingParameter;
                        break;
                }
            }
            return Tuple.Create(formula, final.ToArray());
        }
    }

    /// <summary>
    /// Parser for the RTP formula, "=FL(fqlquery,params)"
    ///  See description above EcParser for more information.
    /// </summary>
    public static class RtpParser
    {
        private enum ParseState
        {
            ExpectingFormula,
            ExpectingOpenParen,
            ExpectingParameter,
            ExpectingCommaOrCloseParen
        }

        private enum Symbols
        {
            TS_Symbol,      // Any symbol which is not a quoted string.
            TS_QuotedString,  // A single word/number/string, enclosed in ''.
            TS_LeftParen,   // Left parentheses - marks the start of the function parameters.
            TS_RightParen,  // Right parentheses - marks the end.
            TS_Comma,      // Parameter seperator.
            TS_End,       // A fictitious token used for marking the end of input.
            S_S,         // The first element of the function. "=FL"
            S_E,         // The main body of a function ie, LEFTPAREN PARAMS RIGHTPAREN
            S_A,         // All of the params, including the Comma PARAM pairing.
            S_M,         // One or more params
            S_P,         // One and only one param
            IS_Space      // Whitespace, ignored by the tokenizer.
        }

        /// <summary>
        /// Quoted strings are matched first so commas and parentheses inside quotes stay in one
        /// token; the quotes are kept in the value.
        /// </summary>
        private static readonly TokenDefinition<Symbols>[] Tokens = new TokenDefinition<Symbols>[]
        {
            new TokenDefinition<Symbols>(@"'[^']*'", Symbols.TS_QuotedString),
            new TokenDefinition<Symbols>(@"[^\)\(\s',]+", Symbols.TS_Symbol),                         // Split on everything not special - ignoring single quote strings with spaces.
            new TokenDefinition<Symbols>(@"\(", Symbols.TS_LeftParen),
            new TokenDefinition<Symbols>(@"\)", Symbols.TS_RightParen),
            new TokenDefinition<Symbols>(@",", Symbols.TS_Comma),
            new TokenDefinition<Symbols>(@"\s", Symbols.IS_Space, true)
        };

        /// <summary>
        /// Grammar: a name, then optionally a parenthesised comma-separated list; S_P allows a
        /// parameter to be empty, as in "(a,,b)".
        /// </summary>
        private static readonly Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>> ParseTable =
        new Dictionary<Symbols, Dictionary<Symbols, List<Symbols>>>
        {
            {
                Symbols.S_S,
                new Dictionary<Symbols, List<Symbols>>
                {
                    {Symbols.TS_Symbol, new List<Symbols>{Symbols.TS_Symbol, Symbols.S_E}}
                }
            },
            {
                Symbols.S_E,
                new Dictionary<Symbols, List<Symbols>>
                {
                    {Symbols.TS_End, new List<Symbols>()},
                    {Symbols.TS_LeftParen, new List<Symbols>{Symbols.TS_LeftParen, Symbols.S_A, Symbols.TS_RightParen}}
                }
            },
            {
                Symbols.S_A,
                new Dictionary<Symbols, List<Symbols>>
                {
                    {Symbols.TS_Symbol, new List<Symbols>{Symbols.TS_Symbol, Symbols.S_M}},
                    {Symbols.TS_Comma, new List<Symbols>{Symbols.TS_Comma, Symbols.S_P, Symbols.S_M}},
                    {Symbols.TS_QuotedString, new List<Symbols>{Symbols.TS_QuotedString, Symbols.S_M}}
                }
            },
            {
                Symbols.S_M,
                new Dictionary<Symbols, List<Symbols>>
                {
                    {Symbols.TS_RightParen, new List<Symbols>()},
                    {Symbols.TS_Comma, new List<Symbols>{Symbols.TS_Comma, Symbols.S_P, Symbols.S_M}}
                }
            },
            {
                Symbols.S_P,
                new Dictionary<Symbols, List<Symbols>>
                {
                    {Symbols.TS_RightParen, new List<Symbols>()},
                    {Symbols.TS_Comma, new List<Symbols>()},    // Allow empty
                    {Symbols.TS_Symbol, new List<Symbols>{Symbols.TS_Symbol}},
                    {Symbols.TS_QuotedString, new List<Symbols>{Symbols.TS_QuotedString}}
                }
            }
        };

        /// <summary>
        /// Returns the formula name and its parameters in order. With no parentheses the parameter
        /// array is empty.
        /// </summary>
        public static Tuple<string, string[]> ParseFormula(string input)
        {
            ParseState state = ParseState.ExpectingFormula;
            string formula = null;
            var final = new List<string>();

            // The end marker is dropped so the state machine below sees only real tokens.
            var tokens = Parser.Parse(input, Symbols.S_S, Symbols.TS_End, Tokens, ParseTable).TakeWhile(token => token.Type != Symbols.TS_End);

            foreach (var token in tokens)
            {
                switch (state)
                {
                    case ParseState.ExpectingFormula:
                        formula = token.Value;
                        state = ParseState.ExpectingOpenParen;
                        break;
                    // This token is the opening parenthesis and is skipped.
                    case ParseState.ExpectingOpenParen:
                        state = ParseState.ExpectingParameter;
                        break;
                    case ParseState.ExpectingParameter:
                        if (token.Type == Symbols.TS_Symbol || token.Type == Symbols.TS_QuotedString)
                        {
                            final.Add(token.Value);
                            state = ParseState.ExpectingCommaOrCloseParen;
                        }
                        else
                        {
                            // A comma or closing parenthesis where a parameter was expected
                            // records an empty parameter, keeping positions aligned.
                            final.Add(string.Empty);
                            state = ParseState.ExpectingParameter;
                        }
                        break;
                    // The comma or closing parenthesis after a parameter is skipped.
                    case ParseState.ExpectingCommaOrCloseParen:
                        state = ParseState.ExpectingParameter;
                        break;
                }
            }
            return Tuple.Create(formula, final.ToArray());
        }
    }

    /// <summary>
    /// Auto switches between FL and EC formats for formula parsing.
    /// </summary>
    public static class FormulaParser
    {
        public static Tuple<string, string[]> ParseFormula(string formula)
        {
            // The check is case-sensitive and ordinal-by-prefix; anything not starting with "EC_P"
            // is parsed as an FL formula.
            if (!formula.StartsWith("EC_P"))
            {
                return RtpParser.ParseFormula(formula);
            }
            return EcParser.ParseFormula(formula);
        }
    }

    /// <summary>
    /// Parses the parameters of the formula (not its talbe name or FQL information).
    /// </summary>
    public static class ParameterParser
    {
        public static void ValidateNoParametersAllowed(string[] parameters)
        {
            ValidateNumParameters(parameters, 0, 0);
        }

        /// <summary>
        /// Expects one parameter in single quotes and returns it without the quotes; an empty
        /// parameter gives an empty string.
        /// </summary>
        public static string ParseForNaParameter(string[] parameters)
        {
            ValidateNumParameters(parameters, 1, 1);
            return GetQuotedParameter(TryGetParameter(parameters, 0));
        }

        public static Constants.DateFormat ParseForDateFormatParameter(string[] parameters)
        {
            ValidateNumParameters(parameters, 1, 1);
            string formatStr = SanitizeFormatStr(TryGetParameter(parameters, 0));

            // No string means use the default.
            if (string.IsNullOrEmpty(formatStr))
            {
                return Constants.DateFormat.DATE;
            }

            Constants.DateFormat format;
            if (!Enum.TryParse(formatStr, true, out format))
            {
                throw new ArgumentException(string.Format(
                    CultureInfo.InvariantCulture,
                    "'{0}' is an unsupported date-format.", formatStr));
            }
            return format;
        }

        /// <summary>
        /// An absent currency yields an empty string, which later removes $CURR$ from the query.
        /// </summary>
        public static string ParseForCurrencyParameter(string[] parameters)
        {
            ValidateNumParameters(parameters, 0, 1);
            return TryGetParameter(parameters, 0);
        }

        /// <summary>
        /// Parses parameters for first Date, second Currency.
        /// </summary>
        /// <param name="parameters"></param>
        /// <returns>
        /// Returns Date in Item1, Currency in Item2.
        /// </returns>
        public static Tuple<string, string> ParseForDateAndCurrencyParameters(string[] parameters)
        {
            ValidateNumParameters(parameters, 0, 2);
            return Tuple.Create(TryGetParameter(parameters, 0), TryGetParameter(parameters, 1));
        }

        private static string TryGetParameter(string[] parameters, int index)
        {
            // Out-of-range or null entries read as an empty string, so callers never get null.
            return index < parameters.Length && parameters[index] != null ? parameters[index] : string.Empty;
        }

        /// <summary>
        /// Too few or too many parameters are only logged for compatibility, except that any
        /// parameter where none is allowed throws.
        /// </summary>
        private static void ValidateNumParameters(string[] parameters, int min, int max)
        {
            if (parameters.Length < min)
            {
                LegacyCompatibilityLogger.LogCompatibilityUsage(LegacyCompatibilityLogger.CompatibilityType.InsufficientParameters, "");
            }
            if (parameters.Length > max)
            {
                if (max == 0)
                {
                    throw new FormatException(string.Format(
                        "Too many parameters were supplied, expected at most {0}.", max));
                }
                LegacyCompatibilityLogger.LogCompatibilityUsage(LegacyCompatibilityLogger.CompatibilityType.ExtraParameters, "");
            }
        }

        private static string GetQuotedParameter(string parameter)
        {
            if (string.IsNullOrEmpty(parameter))
            {
                return string.Empty;
            }
            // Both the first and last characters must be single quotes; a lone "'" passes this
            // check and gives an empty string.
            if (parameter.ElementAt(0) != '\'' || parameter.ElementAt(parameter.Length - 1) != '\'')
            {
                throw new FormatException(string.Format(
                    "The parameter {0} is not a valid quoted string", parameter));
            }
            return parameter.Substring(1, parameter.Length - 2);
        }

        /// <summary>
        /// Validates and removes Quotes from the date-format specified.
        /// Format can be formatted with or without quotes.
        /// If there are quotes, the quotes must come in pairs.
        /// </summary>
        /// <param name="formatStr"></param>
        /// <returns></returns>
        private static string SanitizeFormatStr(string formatStr)
        {
            if (string.IsNullOrEmpty(formatStr))
            {
                return string.Empty;
            }

            // Format strings can either be surrounded with double quotes, or no quotes.
            // Ensure that double quotes on the client's excel don't cause issues with the pattern so
            // that the client doesn't see a misleading exception.
            if (Regex.IsMatch(formatStr, "^(\")[a-zA-Z]+\\1$"))
            {
                return formatStr.Substring(1, formatStr.Length - 2);
            }

            if (Regex.IsMatch(formatStr, "^[a-zA-Z]+$"))
            {
                return formatStr;
            }

            throw new FormatException(string.Format(
                    CultureInfo.InvariantCulture,
                    "'{0}' is an invalid date format.", formatStr));
        }
    }
}
