/*
 * Helpers over IRequest. One sets a query parameter by casting a local enum to the interop
 * parameter type. The other turns the request's header array into a dictionary. Headers may arrive
 * as either a two-dimensional or a jagged string array, and each row's first element becomes the
 * key and its second the value.
 */
using System;
using System.Collections.Generic;
using BelreVo.Interop.DataService;

namespace BelreVo.Office.Productivity.Core.DataService.Extensions
{
    public static class RequestExtensions
    {
        private enum ParameterType : short
        {
            QueryParameter = 0,
            UrlParameter
        }

        public static void SetQueryParameter(this IRequest request, string name, string value)
        {
            // The local enum's value 0 is what reaches SetParameter as the parameter type.
            request.SetParameter((ParameterType_t) ParameterType.QueryParameter, name, value);
        }

        /// <returns> Headers dictionary keyed by header name, compared with the given comparer.</returns>
        /// <exception cref="InvalidOperationException"></exception>
        public static Dictionary<string, string> GetHeadersDictionary(this IRequest request, StringComparer stringComparer)
        {
            Array headers = request.GetHeaders();
            // Dictionary.Add throws ArgumentException when two headers collide under the comparer,
            // for example "Accept" and "accept" with a case-insensitive comparer.
            if (headers is string[,] headersArray)
            {
                var dictionary =
                    new Dictionary<string, string>(stringComparer);
                for (int i = 0; i < headersArray.GetLength(0); i++)
                    dictionary.Add(headersArray[i, 0], headersArray[i, 1]);

                return dictionary;
            }
            else if (headers is string[][] jaggedHeadersArray)
            {
                var dictionary =
                    new Dictionary<string, string>(stringComparer);

                for (int i = 0; i < jaggedHeadersArray.GetLength(0); i++)
                    dictionary.Add(jaggedHeadersArray[i][0], jaggedHeadersArray[i][1]);

                return dictionary;
            }

            throw new InvalidOperationException("Request headers was not of type string[,] or string[][]");
        }
    }
}
