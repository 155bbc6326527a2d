/*
 * Turns a symbol, a request and optional parameters into one upper-cased key of the form
 * SYMBOL^REQUEST(P1,P2). If any piece still carries the "#Calc" marker, the formula is marked
 * unresolved instead. The constructor strips a leading "^=" from the request, folds in the
 * parameters through CollapseParametersIntoRequest, then upper-cases both parts and joins them.
 * Equality and hashing go only by that key, so formulas whose inputs differ only in case compare
 * equal.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace BelreVo.LEO.CoiHook.Fql
{
    public class FdsFormula : IEquatable<FdsFormula>
    {
        public FdsFormula(string symbol, string request, IEnumerable<object> parameters = null)
        {
            // formulas still waiting on a calculation can't be resolved yet
            if (symbol == null || symbol.Contains("#Calc") || request == null || request.Contains("#Calc"))
            {
                // On this path and on the null-collapse path below, QueryKey stays null.
                Unresolved = true;
                return;
            }

            Symbol = symbol.ToUpper();

            // The check is case-sensitive and removes exactly two characters before any
            // upper-casing.
            if (request.StartsWith("^="))
            {
                request = request.Remove(0, 2);
            }

            Request = CollapseParametersIntoRequest(request, parameters);
            if (Request == null)
            {
                Unresolved = true;
                return;
            }

            // Upper-casing runs after the parameters are collapsed, so parameter text is
            // upper-cased too. For example, symbol "abc", request "px" and parameters {1,"d"} give
            // the key "ABC^PX(1,D)".
            Request = Request.ToUpper();
            QueryKey = Symbol + "^" + Request;
        }

        public string Symbol { get; private set; }

        public string Request { get; private set; }

        public string QueryKey { get; private set; }

        public bool Unresolved { get; private set; }

        // Appends the parameters to the request as "(p1,p2,...)"; null if any parameter is still calculating
        private static string CollapseParametersIntoRequest(string request, IEnumerable<object> parameters)
        {
            // Null parameters leave the request untouched, but an empty sequence still appends
            // "()".
            if (parameters == null)
            {
                return request;
            }

            // This case throws rather than marking the formula unresolved.
            if (request.EndsWith(")"))
            {
                throw new ArgumentException("Formula query ends with ')' but formula also has additional parameters");
            }

            var collapsed = new StringBuilder(request).Append('(');
            var isFirst = true;
            foreach (var parameter in parameters)
            {
                // A comma goes before every item after the first, null items included, so a null
                // keeps its slot: {1, null, 3} gives "(1,,3)".
                if (!isFirst)
                {
                    collapsed.Append(',');
                }
                isFirst = false;

                if (parameter == null)
                {
                    continue;
                }

                var text = parameter.ToString();
                if (text.Contains("#Calc"))
                {
                    return null;
                }
                collapsed.Append(text);
            }

            return collapsed.Append(')').ToString();
        }

        public bool Equals(FdsFormula other)
        {
            return QueryKey == other.QueryKey;
        }

        public override int GetHashCode()
        {
            return QueryKey.GetHashCode();
        }
    }
}
