/*
 * Maps each interop HTTP method value to an uppercase name, for example HTTP_POST to "POST". Any
 * value outside the five listed cases, including an integer cast to the enum, yields "UNKNOWN"
 * instead of throwing.
 */
using BelreVo.Interop.DataService;

namespace BelreVo.Office.Productivity.Core.DataService.Extensions
{
    static class HttpMethodExtensions
    {
        internal static string ToShortName(this HttpMethod_t httpMethod)
        {
            switch (httpMethod)
            {
                case HttpMethod_t.HTTP_DEFAULT:
                    return "DEFAULT";
                case HttpMethod_t.HTTP_GET:
                    return "GET";
                case HttpMethod_t.HTTP_POST:
                    return "POST";
                case HttpMethod_t.HTTP_PUT:
                    return "PUT";
                case HttpMethod_t.HTTP_DELETE:
                    return "DELETE";
                default:
                    return "UNKNOWN";
            }
        }
    }
}
