/*
 * Turns a formula's FQL template and its parsed parameters into the final query text by filling
 * placeholders. A template containing $ARGSTR$ takes every parameter as a comma-joined list.
 * Otherwise, the placeholders present decide how many parameters are expected and which
 * ParameterParser check runs, and the values then replace $CURR$ and $DATE$.
 */
using System;

namespace RtdServer.TopicFactory
{
    internal static class FqlQueryBuilder
    {
        public static string ConstructFqlQuery(string fqlQuery, string[] parameters)
        {            
            if (string.IsNullOrEmpty(fqlQuery))
            {
                throw new FormulaConstructException("Formula does not have an associated FQL query.");
            }            
            if (parameters == null)
            {
                throw new FormulaConstructException("Parameter array cannot be null");
            }
            // $ARGSTR$ wins over positional mode, so any $CURR$ or $DATE$ in the same template is
            // left untouched.
            if (fqlQuery.Contains("$ARGSTR$"))
            {
                return InsertArgsAndGetQuery(fqlQuery, parameters);
            }

            int numFqlParams = NumFqlParameters(fqlQuery);
            switch (numFqlParams)
            {
                case 0:
                    // Any supplied parameter makes this throw a FormatException, because the
                    // allowed maximum is zero.
                    ParameterParser.ValidateNoParametersAllowed(parameters);
                    return InsertPositionalArgsAndGetQuery(fqlQuery);
                case 1:
                    string curr = ParameterParser.ParseForCurrencyParameter(parameters);
                    return InsertPositionalArgsAndGetQuery(fqlQuery, curr);
                case 2:
                    // The date comes first and the currency second. For example, parameters
                    // ["20200101","USD"] give $CURR$→USD and $DATE$→20200101.
                    var dateAndCurrParams = ParameterParser.ParseForDateAndCurrencyParameters(parameters);
                    return InsertPositionalArgsAndGetQuery(fqlQuery, dateAndCurrParams.Item2, dateAndCurrParams.Item1);
                default:
                    throw new FormulaConstructException(
                        "More than 2 FQL parameters is not supported for '" +
                        fqlQuery + "'.");
            }
        }

        static string InsertArgsAndGetQuery(string fqlQuery, string[] parameters)
        {
            if (parameters.Length > 10)
            {
                throw new FormulaConstructException(String.Format(
                    "More than 10 FQL parameters is not currently supported for '{0}'.", fqlQuery));
            }

            // Empty parameters keep their slot. For example, ["a","","b"] becomes "a,,b".
            string args = String.Join(",", parameters); 
            return fqlQuery.Replace("$ARGSTR$", args);
        }

        /// <summary>
        /// The resulting query and args(key) are used to form the FQL cache key.
        /// If this is changed such that the key values change, the impact is that users will have
        ///  to requery their FL functions in order to get the results stored in cache.  
        /// </summary>
        private static string InsertPositionalArgsAndGetQuery(
            string fqlQuery, string currency = "", string date = "")
        {
            return fqlQuery.Replace("$CURR$", currency).Replace("$DATE$", date);
        }

        private static int NumFqlParameters(string fql)
        {
            // $DATE$ alone still counts as two, because the date is read from the first parameter
            // position.
            if (fql.Contains("$DATE$"))
            {
                return 2;
            }

            if (fql.Contains("$CURR$"))
            {
                return 1;
            }

            return 0;
        }        
    }
}
