/*
 * Sends formulas to a pipe data service and turns its JSON replies into PipeFqlResponse lists.
 * Fetch runs one formula through RefreshSession, copies the binary data into a StreamingResponse
 * and parses it. FetchAsync builds a batch request, tags it with the session id and a progress
 * callback, and starts a streamed execution whose chunks go to the caller's callback.
 * ProcessResponse deserializes with FqlJsonConverter and returns an empty list for a failed
 * request or on any exception, logging usage for out-of-memory and JSON reader errors.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Controls;
using System.Windows.Documents;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using Microsoft.VisualBasic.Devices;
using Newtonsoft.Json;

namespace BelreVo.LEO.CoiHook.Fql
{
    class StreamingPipeFqlApi : BasePipeFqlApi
    {

        public IFqlResponse Fetch(FdsFormula formula)
        {
            var done = RefreshSession(formula, out var response);
            var streamingResponse = new StreamingResponse()
            {
                RequestSuccess = response.RequestSucceeded()
            };

            var bytes = new byte[response.DataAsBinary.Length];
            // Each element of DataAsBinary is unboxed with a byte cast, so the elements must be
            // boxed bytes or the cast throws.
            bytes = response.DataAsBinary.OfType<object>().Select(obj => (byte) obj).ToArray();
            streamingResponse.ResponseStream.Add(bytes);

            // When RefreshSession reports the fetch is not done, null is returned instead of a
            // parsed response.
            if (!done)
            {
                return null;
            }
            // Only the first parsed response is used; an empty list, from a failed request or a
            // parse error, makes First throw InvalidOperationException.
            return ProcessResponse(streamingResponse).First().Response;
        }

        public IStreamReceiver FetchAsync(IEnumerable<FdsFormula> formulas, IProgressCallback progressCallback, IStreamReceiverCallback streamingCallback)
        {
            var request = CreateRequest(formulas);
            _session.AddSessionId(request);
            request.SetProgressCallback(progressCallback);

            return _executor.StreamAsyncExecute(request, streamingCallback);
        }

        public IEnumerable<PipeFqlResponse> ProcessResponse(StreamingResponse response)
        {
            try
            {
                var serializer = new JsonSerializer();
                serializer.Converters.Add(new FqlJsonConverter());
                // The stream is parsed as UTF-8 JSON only when RequestSuccess is true. A
                // deserialized object that is not a List<PipeFqlResponse> comes back as null
                // through the as cast.
                var streamReader = new StreamReader(response.ResponseStream, Encoding.UTF8);
                return response.RequestSuccess
                    ? serializer.Deserialize(streamReader, typeof(List<PipeFqlResponse>)) as List<PipeFqlResponse>
                    : new List<PipeFqlResponse>();
            }
            catch (OutOfMemoryException outOfMemoryException)
            {
                Utilities.Atlas.Log.Error("Ran out of memory processing =FDS response", outOfMemoryException);
                // Physical memory is reported in megabytes by dividing bytes by 1024 twice:
                // 17179869184 bytes gives 16384.
                var memoryCapacity = new ComputerInfo().TotalPhysicalMemory / 1024 / 1024;

                var args = new Dictionary<string, string>
                {
                    ["APP"] = "Microsoft Excel",
                    ["Action"] = "StreamingFdsOutOfMemory",
                    ["RAM"] = $"@JSON:{JsonConvert.SerializeObject(memoryCapacity)}"
                };
                Utilities.Atlas.Log.Usage("LEO", args);

                return new List<PipeFqlResponse>();
            }
            catch (JsonReaderException e)
            {
                Utilities.Atlas.Log.Error("Error while parsing the =FDS JSON response", e);

                var args = new Dictionary<string, string>
                {
                    ["APP"] = "Microsoft Excel",
                    ["Action"] = "FDSJsonReaderException"
                };
                Utilities.Atlas.Log.Usage("LEO", args);
                
                return new List<PipeFqlResponse>();
            }
            catch (Exception e)
            {
                Log.Error("Error processing =FDS response", e);
                return new List<PipeFqlResponse>();
            }
        }
    }
}
