/*
 * Contract for handling the raw text of an error response.
 */
namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair;

public interface IPitchFlairServiceErrorProcessor
{
    void ProcessErrorResponse(string responseData);
}
