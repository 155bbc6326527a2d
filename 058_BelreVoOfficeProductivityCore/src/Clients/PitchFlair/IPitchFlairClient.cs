/*
 * Contract for sending an aggregated replace prompt and receiving the results as a sequence of
 * strings, cancellable by token.
 */
using BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models;

using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair;

public interface IPitchFlairClient
{
    Task<IEnumerable<string>> AggregatedReplaceAsync(AggregatedReplacePromptData prompt, CancellationToken token = default);
}
