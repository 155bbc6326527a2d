// Stand-in for the maker's =FDS formula service (equalsfdsfql): the formulas of a request come as
// SYMBOL_EXPRS, "SYMBOL^FORMULA;;" each, and are evaluated by the formula service's stand-in
// (FQLDLL, from stubs/data/fql). The answer is a JSON array, one object per formula in the
// request's order: {"$symbol", "$expression", "$error" (0: good), "$value": rows of values}. A
// request starts a state (session) whose id the answer's X-Fql-Service-State-Id header gives; a
// request naming a state (FQL_STATE_ID) the service never gave is refused (404), as an expired one.
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.FQLDLL;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class EqualsFdsFqlService
    {
        public const string ServiceName = "equalsfdsfql";
        private static readonly HashSet<string> States = new HashSet<string>();

        public static bool TryAnswer(string serviceName, IDictionary<string, string> parameters, out ExecutorClass.Response answer)
        {
            answer = null;
            if (serviceName != ServiceName)
                return false;

            string stateId;
            if (parameters.TryGetValue("FQL_STATE_ID", out stateId))
            {
                lock (States)
                {
                    if (!States.Contains(stateId))
                    {
                        answer = new ExecutorClass.Response(404, "Not Found", string.Empty);
                        return true;
                    }
                }
            }
            else
            {
                stateId = Guid.NewGuid().ToString("N");
                lock (States)
                    States.Add(stateId);
            }

            string expressions;
            parameters.TryGetValue("SYMBOL_EXPRS", out expressions);
            var formulas = (expressions ?? string.Empty).Split(new[] { ";;" }, StringSplitOptions.RemoveEmptyEntries)
                .Select(expression => expression.Split(new[] { '^' }, 2))
                .ToList();

            var request = new RequestListClass();
            foreach (var formula in formulas)
                request.Add(formula[0], formula.Length > 1 ? formula[1] : string.Empty);
            var response = new Client().Fetch(request);

            var results = new JArray();
            for (int i = 0; i < formulas.Count; i++)
            {
                var result = response.get_Item(i);
                var item = new JObject
                {
                    { "$symbol", formulas[i][0] },
                    { "$expression", formulas[i].Length > 1 ? formulas[i][1] : string.Empty },
                    { "$error", result.Status == ResultStatus.resultStatusGood ? 0 : 1 },
                };
                if (result.Status == ResultStatus.resultStatusGood)
                    item.Add("$value", new JArray(result.Cast<IRow>().Select(row => new JArray(Enumerable.Range(0, row.Count).Select(column => row[column])))));
                results.Add(item);
            }

            answer = new ExecutorClass.Response(200, "OK", results.ToString(Newtonsoft.Json.Formatting.None));
            answer.Headers["X-Fql-Service-State-Id"] = stateId;
            return true;
        }
    }
}
