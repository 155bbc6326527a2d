{
  "TickerRegex": "^[A-Z]{2,5}$",
  "NonTickerWordSets": ["commonWords"],
  "WordRegex": "[A-Za-z0-9][A-Za-z0-9'&-]*",
  "InitialRegex": "\\b[A-Z]\\.\\s?",
  "ParenthesesRegex": "[()]",
  "WordSets": {},
  "NounGrammar": {
    "EvaluationOrder": ["c", "I", "C"],
    "Classes": {
      "c": { "Token": "c", "WordSet": "commonWords", "ForceLowercase": true },
      "I": { "Token": "I", "MatchRegex": "^[A-Z]\\.$" },
      "C": { "Token": "C", "MatchRegex": "^[A-Z][A-Za-z'&-]*$" }
    },
    "ProperNounRegex": "[CI]*C"
  }
}
