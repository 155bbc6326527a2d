namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using Newtonsoft.Json;

    /// <summary>
    /// Represents the response to an individual FQL request needed for auto-btics data.
    /// By keeping the response apart from the FqlRequest, it makes it possible to
    /// automatically de-duplicate and cache FQL results.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class FqlResponse
    {
        /// <summary>
        /// The response for a FqlRequest.
        /// </summary>
        [JsonProperty("Response")]
        public IList<object> Response { get; set; }
        
        /// <summary>
        /// Constructor for the <see cref="FqlResponse"/>
        /// </summary>
        /// <param name="response">Value of Response; <see cref="Response"/>.</param>
        internal FqlResponse(IEnumerable<object> response)
        {
            // The given sequence is copied into a new list here.
            Contract.Requires(response != null);

            Response = response.ToList();
        }

        [JsonConstructor]
        internal FqlResponse() { }

        /// <summary>
        /// A rough estimate of the memory usage represented by the response.
        /// </summary>
        public int Size
        {
            get
            {
                if (Response == null)
                {
                    return 0;
                }

                // Sizing looks only at the first item and assumes all items share its type.
                if (Response.Count == 0)
                {
                    return 0;
                }
                
                var itemSize = 0;
                var firstRow = Response[0];
                if (firstRow is int)
                {
                    itemSize = sizeof(int);
                }
                else if (firstRow is long)
                {
                    itemSize = sizeof(long);
                }
                else if (firstRow is double)
                {
                    itemSize = sizeof(double);
                }
                else
                {
                    if (firstRow is string)
                    {
                        // Strings are measured by total character count, not item count; a
                        // non-string item later is skipped.
                        foreach (var str in Response)
                        {
                            var text = str as string;
                            if (text != null)
                            {
                                itemSize += text.Length;
                            }
                        }

                        return itemSize;
                    }
                    
                    if (firstRow is float)
                    {
                        itemSize = sizeof(float);
                    }
                    else
                    {
                        // Any other type, including NA values, is counted as an int.
                        itemSize = sizeof(int);
                    }
                }

                return itemSize * Response.Count;
            }
        }
    }
}
