using BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models;
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Interop.DataService;
using Newtonsoft.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Text;
using Newtonsoft.Json.Serialization;
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;

namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair
{
    internal class PitchFlairClient : IPitchFlairClient
    {
        private readonly IExecutor _executor;
        private readonly IDataServiceClient _dataServiceClient;
        private readonly IPitchFlairServiceErrorProcessor _errorProcessor;

        public PitchFlairClient(IExecutor executor, IDataServiceClient dataServiceClient)
        {
            this._executor = executor;
            this._dataServiceClient = dataServiceClient;
            this._errorProcessor = new PitchFlairServiceErrorProcessor();
    }

        /// <summary>
        /// Calls PitchFlair Aggregated Replace API. This API method uses a JSON POST request,
        /// which is why various headers are set for the request via the client's HTTP helper methods.
        /// </summary>
        public async Task<IEnumerable<string>> AggregatedReplaceAsync(AggregatedReplacePromptData prompt, CancellationToken token = default(CancellationToken))
        {
            // The request id stays local, but headers and body go on it directly, which works
            // because the context wraps this same request object.
            var request = _executor.CreateRequest("pitchflair", "/api/beta/aggregated-replace");
            RequestContext context = new RequestContext(request);
            context.Request.HttpMethod = HttpMethod_t.httpPost;

            // The prompt serializes with default Newtonsoft settings, so the JSON property names
            // keep their Pascal casing, for example Data, NewContent and ShouldRestrictSize.
            // Json.NET 13 has no SerializeObjectAsync; it serialized on a task, as here.
            string promptAsJson = await Task.Run(() => JsonConvert.SerializeObject(prompt));

            request.SetHeader("Content-Type", "application/json");
            request.SetHeader("fds-app-name", "reslide-ai");
            request.SetHeader("fds-user-name", UserInformation.UserName);
            request.SetHeader("fds-user-serial", UserInformation.Serial);
            request.Data = Encoding.UTF8.GetBytes(promptAsJson);

            var response = await _dataServiceClient.ExecuteRequestAsync(context, token);
            // ProcessErrorResponse always throws, so the deserialize below runs only on success.
            if (!response.RequestSucceeded())
            {
                _errorProcessor.ProcessErrorResponse(response.DataAsString);
            }

            // A success body of "null" deserializes to null rather than to an empty sequence.
            return JsonConvert.DeserializeObject<IEnumerable<string>>(response.DataAsString);
        }
    }
}
