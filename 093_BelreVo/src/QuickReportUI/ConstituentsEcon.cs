/*
 * Fetches the economic report options for a named database with a single remote
 * "GETECONOPTIONOFDB" query. The first result's value string is deserialized into AllOptEconRpt,
 * ignoring default values. Returns null when the service gives no parsed JSON or no
 * result[0].value.
 */
using System;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;

namespace QuickReportUI
{
   class ConstituentsEcon
   {
      #region JSON Services

      static public AllOptEconRpt Fetch(string Diesename_, RemoteFctParams remotefctparams) // take only first
      {
         var query = new Query();
         query.Add(new BelreVo.QRLib.Service.Action
         {
            action = "qr_query",
            parameters = new Parameters(new RequestEcon{Diesename = Diesename_}, "GETECONOPTIONOFDB")
         });
         var resultRemote = RemoteFctCommandFactory.RemoteFctService(remotefctparams.serviceType).Execute(query);
         if (resultRemote.parsedJson == null)
            return null;

         Newtonsoft.Json.Linq.JToken tok_value = resultRemote.parsedJson.SelectToken("result[0].value", false);
         if (tok_value == null)
            return null;
         // The (string) cast requires the token to be a JSON string holding the serialized
         // options.
         return Newtonsoft.Json.JsonConvert.DeserializeObject<AllOptEconRpt>((string)tok_value, new JsonSerializerSettings { DefaultValueHandling = DefaultValueHandling.Ignore });
      }

      private class RequestEcon
      {
         public string Diesename;
      }
      #endregion
   }
}
