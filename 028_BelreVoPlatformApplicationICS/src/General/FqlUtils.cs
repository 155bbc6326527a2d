namespace BelreVo.Platform.Application.ICS.General {
  using System;
  using System.Collections.Generic;
  using System.Text;

  /// <summary>
  /// Provides static FQL utility functions.
  /// </summary>
  public static class FqlUtils {
    /// <summary>
    /// Parses out specified FQL parameters, and outputs the new FQL to get the requested data.
    /// </summary>
    /// <param name="dataMap">Dictionary of variables to their values (such varFF_DEBT: FF_DEBT).  Variables are case sensitive.</param>
    /// <param name="variableMap">Dictionary of variables for such that each key maps to it's corresponding value (such as variable100 mapping to 2000).</param>
    /// <param name="adjustedStartDate">The normalized start date that will be inserted as varSD.</param>
    /// <param name="fqlCode">The FQL code to parse.</param>
    /// <param name="freq">The frequency to apply to the FQL statement if it isn't Automatic.</param>
    /// <returns>A valid FQL string which can be used to retrieve the desired data.</returns>
    public static string ParseFQLParameters(IDictionary<string, string> dataMap, TernarySearchTree<string> variableMap, string adjustedStartDate, string fqlCode, FrequencySetting freq) {
      // substitute varREL_DATA in the code first, then clear its value in the map
      string replacedStr = string.Empty;
      // varREL_DATA is substituted on its own before anything else, so whatever its value contains
      // is also seen by the data-mapping and variable passes below; blanking it in the map
      // afterwards keeps the final pass from inserting it a second time.
      if (variableMap.TryGetValue("varREL_DATA", ref replacedStr) && !string.IsNullOrWhiteSpace(replacedStr)) {
        var replace = new TernarySearchTree<string>(false);
        replace.Insert("varREL_DATA", replacedStr);
        fqlCode = ReplaceValues(fqlCode, replace);
        variableMap["varREL_DATA"] = string.Empty;
      }

      // Data mappings are prepended before the variable pass, so any variables inside the inserted
      // mapping text are replaced too.
      fqlCode = ParseOutDataMappings(dataMap, fqlCode);

      // Registered as a variable so the final pass collapses a doubled separator into one, such as
      // the one left where a variable was replaced with an empty value.
      variableMap.Insert(";;", ";");
      // if varPRICE_DB is in database, use it to get database code
      string tmpStr = null;
      // tmpStr stays null when the key is missing, and a value that does not parse as an integer
      // leaves varDB as it was.
      variableMap.TryGetValue("varPRICE_DB", ref tmpStr);
      int sid = 0;
      if (tmpStr != null && Int32.TryParse(tmpStr, out sid)) {
        variableMap.Insert("varDB", Globals.GetDatabaseCode(sid));
      }
      // if varFRQ is not set to automatic add it to the database
      if (freq.ResolvedId.Length > 0 && FrequencySetting.Automatic != freq) {
        variableMap.Insert("varFRQ", freq.ResolvedId);
      }

      // Inserted last, so it replaces any earlier varSD entry in the map.
      variableMap.Insert("varSD", adjustedStartDate);
      return ReplaceValues(fqlCode, variableMap);
    }

    /// <summary>
    /// Takes a target string with variables and a mapping of those variables to produce a new string.
    /// </summary>
    /// <param name="targetString">The string containing variables to be replaced.</param>
    /// <param name="variableMap">A mapping of variables to values.</param>
    /// <returns>A replaced mapped string.</returns>
    public static string ReplaceValues(this string targetString, TernarySearchTree<string> variableMap) {
      // Greedy longest-match substitution: the text grows one character at a time while it is
      // still a prefix of some key, then the longest key with a value wins, and scanning resumes
      // right after it.
      var sb = new StringBuilder(targetString.Length);
      var prefixStart = 0;
      var pos = 0;
      // The trailing null character forces every prefix to end at least once at the end of the
      // input, so a key at the very end is still matched.
      var input = variableMap.Normalize(targetString) + '\0';  // add this line to normalize the target string before searching mapping.  This is to avoid ASCII conflicts.
      var len = input.Length;
      string result = null;

      // The loop runs to pos == len on purpose; the prefix check must fail there so that the last
      // pending prefix is resolved.
      for (pos = 0; pos <= len; pos++) {
        bool isPrefix = variableMap.IsValidPrefix(input, prefixStart, pos, false);

        if (!isPrefix) {
          int consumedLength;

          // This retrieves the best match.  It searches for the last node in the tree at that position with a value.
          if (variableMap.TryGetBestMatchingValue(input, prefixStart,
              keyEnd: (pos - 1), normalize: false, lengthOfKeyMatched: out consumedLength, bestMatch: ref result)) {
            // a match was found: append its value and continue after the consumed text
            sb.Append(result);
            // This rewinds pos to prefixStart + consumedLength. For example, with prefixStart 0,
            // pos 9 and a 5-character match, pos goes back to 5, so characters read past the match
            // are scanned again.
            pos -= (pos - prefixStart - consumedLength);
            // The loop's pos++ runs after this, so the character at the new prefixStart is tested
            // together with the one after it rather than on its own.
            prefixStart = pos;


          } else {
            // Unmatched characters are copied from the original string, not the normalized one, so
            // normalization only affects matching. The guard skips the appended null character.
            if (prefixStart < targetString.Length) {
              sb.Append(targetString[prefixStart]);
            }

            prefixStart++;
            pos = prefixStart;
          }
        }
      }
      return sb.ToString();
    }

    /// <summary>
    /// Given all found properties in the specified FQL, it will scan the data map for those properties and insert their values.
    /// </summary>
    /// <param name="dataMap">Dictionary where {Key,Value} maps to {Property, DataMapValue}.</param>
    /// <param name="fqlCode">FQL containing properties and values.</param>
    /// <returns>A string where all recognized properties have been inserted.</returns>
    public static string ParseOutDataMappings(this IDictionary<string, string> dataMap, string fqlCode) {
      // Every mapped value goes in at position 0, so the values come out in reverse order of their
      // first appearance, ahead of the original code.
      var parsedFqlCode = new StringBuilder(fqlCode);
      var insertedMappings = new HashSet<string>();

      // Tokens are split on brackets, commas and semicolons only, so a property next to an
      // operator or a space is not split off and does not match.
      foreach (var s in parsedFqlCode.ToString().Split("()[],;".ToCharArray())) {
        // only find series properties, not other variables, since some variables start with 'FF_'
        string mappedValue;
        if (s.Length > 0 && Globals.MatchesSeriesPropertyPattern(s)
          && dataMap.TryGetValue(s, out mappedValue)
          && !insertedMappings.Contains(s)) {
          parsedFqlCode.Insert(0, mappedValue);
          insertedMappings.Add(s);
        }
      }

      return parsedFqlCode.ToString();
    }

    /// <summary>
    /// Creates FQL statement that points towards Audit information.
    /// The FQL statement will reference the specified index in a double array of FQL statements
    ///  specified in fqlToAudit.
    /// </summary>
    /// <param name="fqlToAudit">FQL Formula that would be legal in DOUBLE_ARRAY x=fqlToAudit</param>
    /// <param name="index">Index of statement in array to audit</param>
    /// <returns>FQL Formula to retrieve audit link on specified index from fqlToAudit array</returns>
    public static string GetAuditLinkFormula(this string fqlToAudit, int index) {
      // Trailing semicolons are stripped so the formula can sit inside the assignment, which
      // supplies its own terminator.
      string trimmedFql = fqlToAudit.TrimEnd(new[] { ';' });
      return string.Format("DOUBLE_ARRAY x={0}; x[{1}].LINKS;", trimmedFql, index);
    }

    /// <summary>
    /// Creates FQL statement that points towards audit information.
    /// ISAV function put at the end of a statement that could be in an array definition.
    /// </summary>
    /// <param name="fqlToAudit">FQL formula that would be legal in DOUBLE_ARRAY x=fqlToAudit</param>
    /// <returns>FQL Formula to evaluate whether audit information is available for the last FQL statement
    /// in the fqlToAudit string.</returns>
    public static string GetCanAuditFormula(this string fqlToAudit) {
      // Index -1 addresses the last element of the array, which is the final statement in
      // fqlToAudit.
      string trimmedFql = fqlToAudit.TrimEnd(new[] { ';' });
      return string.Format("DOUBLE_ARRAY x={0}; ISAV(x[-1].LINKS);", trimmedFql);
    }

    /// <summary>
    /// Determines if an int, as returned by isav function, returned true.
    /// </summary>
    /// <param name="returnedByIsav">Integer as returned by ISAV function.</param>
    /// <returns>True if it returned true, false otherwise.</returns>
    public static bool HasIsavReturnedTrue(this int returnedByIsav) {
      // Only exactly 1 counts as true; 0, negative values and anything else count as false.
      return 1 == returnedByIsav;
    }

    /// <summary>
    /// Builds a string array of the curve ids and selects the entry at index. The id formula
    /// already ends in ';', which separates the two statements.
    /// </summary>
    public static string GetYieldCurveTimeSeriesFormula(string yieldCurveFormula, int index) {
      return string.Format("STRING_ARRAY x={0} x[{1}]", GetYieldCurveIdFormula(yieldCurveFormula), index);
    }

    public static string GetYieldCurveIdFormula(string yieldCurveFormula) {
      // Any trailing semicolons are removed before .ids is appended, so a terminated formula does
      // not become 'x;.ids;'.
      return string.Format("{0}.ids;", yieldCurveFormula.TrimEnd(new[] { ';' }));
    }
  }
}
