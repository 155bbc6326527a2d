/*
 * Wires one new ExecutorClass into both the DataServiceClient that DataServiceClientBuilder builds
 * and the PitchFlairClient, so the two share an executor; each call creates a fresh set of
 * objects.
 */
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Interop.DataService;

namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair
{
    public static class PitchFlairFactory
    {
        /// <summary>
        /// Creates a preferred instance of the PitchFlair client.
        /// </summary>
        public static IPitchFlairClient CreatePitchFlairClient()
        {
            var executor = new ExecutorClass();
            var dataServiceClient = new DataServiceClientBuilder(executor).Build();
            return new PitchFlairClient(executor, dataServiceClient);
        }
    }
}
