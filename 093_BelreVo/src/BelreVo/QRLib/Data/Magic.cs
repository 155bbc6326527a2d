/*
 * Asks the remote service chosen by options.serviceType to convert the options' formulas with the
 * "FQLSCRCONVERT" query and writes the returned list back into options.ls_formula. Returns false
 * only when the reply has no parsed JSON.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using BelreVo.QRLib.Service;

namespace BelreVo.QRLib.Data
{
    internal static class Magic
    {
        public static bool Convert(Options options)
        {
            Query query = new Query();

            query.Add(new Service.Action { action = "qr_query", parameters = new Parameters(options, "FQLSCRCONVERT") });

            IRemoteFctCommand.Result result = RemoteFctCommandFactory.RemoteFctService(options.serviceType).Execute(query);

            if (result.parsedJson == null)
            {
                return false;
            }

            // Get result[0].value
            JToken jsonResult = ((JToken)result.parsedJson).SelectToken("result[0].value", false);
            List<Formula> ls_formula = jsonResult == null ? null : JsonConvert.DeserializeObject<List<Formula>>(jsonResult.ToString());
            // A reply without result[0].value leaves the formulas untouched yet still returns
            // true; otherwise the collection is cleared and refilled in place, so other holders of
            // it see the new items.
            if (ls_formula != null)
            {
                options.ls_formula.Clear();
                foreach (var formula in ls_formula)
                {
                    options.ls_formula.Add(formula);
                }
            }
            return true;
        }
    }
}
