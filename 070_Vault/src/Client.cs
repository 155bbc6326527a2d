using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;

using BelreVo.Interop.DataService;

namespace Vault
{
    /// <summary>
    /// Client for the Vault service. Each call builds a new executor and a new request, so an
    /// instance holds no connection state between calls.
    /// </summary>
    public class Client
    {

        #region Fields
        private string m_serial;
        private string m_username;

        #endregion

        #region Constructors
        /// <summary>
        /// DFP Client that allows sending requests to Vault with HEADERS.
        /// </summary>
        public Client()
        {
               
        }
        #endregion

        #region Methods

        /// <summary>
        /// Sets a tag in the VAULT tag table. This tag can be applied to any VAULT object using SetMetadata.
        /// If a tag is already present it will return the guid of the matching tag. 
        /// If the entry isn't present and addIfNotPresent is true it will return the guid of the tag once it is added in Vault.
        /// </summary>
        /// <param name="pTag">tag to be add or get</param>
        /// <param name="addIfNotPresent">add tag if not already present</param>
        /// <param name="pColor">color of tag if added to vault</param>
        /// <returns>Tag Guid, else string.empty.</returns>
        public string SetTag(string pTag, bool addIfNotPresent, string pColor = "")
        {
            // retrieve current tags
            VaultResponse tagResponse = SendRequest(new GetTagsRequest("*"));
            if (!tagResponse.Success)
            {
                // A failed tag lookup throws, while a failed add returns an empty string. Callers
                // therefore see two different failure shapes.
                throw new Vault.Exception(Vault.Status.UNKNOWN, tagResponse.ErrorCode.ToString() + tagResponse.ErrorMessage);
            }

            // Tag names are matched exactly and case-sensitively. If several tags share the name,
            // the first one returned wins.
            Utils.Tag tagGet = tagResponse.GetTagsResult.FirstOrDefault(t => t.Name == pTag);
            if (tagGet != null)
            {
                // return guid for tag already present
                return tagGet.Guid;
            }

            // When addIfNotPresent is false and the name is not found, the method falls through
            // and returns an empty string.
            if (addIfNotPresent)
            {
                // add tag if not already present
                Utils.Tag tagAdd = new Utils.Tag { Name = pTag, Color = String.IsNullOrEmpty(pColor) ? "Unspecified" : pColor };
                // There is a gap between the lookup and this add, so another client can create the
                // same name in between.
                VaultResponse tagAddResponse = SendRequest(new AddTagRequest(tagAdd));
                if (tagAddResponse.Success)
                {
                    // The add response holds a single tag built from the trimmed body text. Only
                    // its Guid is set, so index 0 always exists on success.
                    tagAdd.Guid = tagAddResponse.GetTagsResult[0].Guid;
                    return tagAdd.Guid;
                }
            }
            // return empty guid if tag is not already in Vault
            // and a problem occured while attempting to add it.
            return string.Empty;
        }

        /// <summary>
        /// Function used to send a direct request to Vault with HEADERS.
        /// </summary>
        /// <param name="request">HTTP request to send.</param>
        /// <returns>Return response.</returns>
        public VaultResponse SendRequest(GenericRequest request)
        {
            // The response remembers the action because ReadResponse picks its parsing branch from
            // it.
            VaultResponse response = new VaultResponse(request.Action);

            // Only Vault.Exception is rewrapped. Exceptions from the executor or from JSON parsing
            // pass through unchanged.
            try
            {
                IResponse rawResponse = PrepHttpRequest(
                    request,
                    request.GetQueryArguments(),
                    request.GetHttpHeaders()
                );
                response.ReadResponse(rawResponse);
            }
            catch (Vault.Exception ex)
            {
                // A delete request lands here as a WebException, because VaultActionToHttpMethod
                // throws for that action.
                throw new WebException("Exception occured when sending Vault request, see inner exception for details", ex);
            }

            return response;
        }

        private IResponse PrepHttpRequest(GenericRequest request,
             Dictionary<string, string> queryArguments, Dictionary<string, string> headers)
        {
            IExecutor executor = new ExecutorClass();
            IRequest idsRequest = executor.CreateRequest("Vault", request.GetResourcePath());

            // Bypasses cached responses so that reads after add, modify or setMetadata see current
            // data.
            idsRequest.DisallowCachedResponse();

            // build request and write attachment data
            foreach (var header in headers)
            {
                idsRequest.SetHeader(header.Key, header.Value);
            }

            foreach (var queryArgument in queryArguments)
            {
                idsRequest.SetParameter(ParameterType_t.URL, queryArgument.Key, queryArgument.Value);
            }

            // The method is chosen only after headers and parameters are set. It can throw for
            // delete or an unknown action, and in that case no request is executed.
            idsRequest.HttpMethod = Utils.VaultActionToHttpMethod(request.Action);

            // Only POST and PUT carry a body. GET requests never call WriteBody, even if the
            // request holds content.
            if (idsRequest.HttpMethod == HttpMethod_t.POST || idsRequest.HttpMethod == HttpMethod_t.PUT)
            {
                using (MemoryStream s = new MemoryStream())
                {
                    request.WriteBody(s);
                    idsRequest.Data = s.ToArray();
                    s.Close();
                }
            }

            return executor.Execute(idsRequest);
        }

        #endregion
    }

    class Constants
    {
        #region Fields
        /// <summary>
        /// These action strings are compared with ordinal equality in VaultActionToHttpMethod and
        /// ReadResponse, so they must match exactly.
        /// </summary>
        internal static string c_false = "False";
        internal static string c_true = "True";
        internal static string c_action_add = "add";
        internal static string c_action_modify = "modify";
        internal static string c_action_get = "get";
        internal static string c_action_exists = "exists";
        internal static string c_action_list = "list";
        internal static string c_action_delete = "delete";
        internal static string c_action_get_metadata = "getMetadata";
        internal static string c_action_set_metadata = "setMetadata";
        internal static string c_action_get_tags = "getTags";
        internal static string c_action_add_tags = "addTags";
        /// <summary>
        /// These constants are not read by any code shown here.
        /// </summary>
        internal static string c_fds_3p_user_state = "X-Fds-3p-USER-STATE";
        internal static string c_internal = "INTERNAL";
        internal static System.Text.Encoding c_encoding = System.Text.Encoding.UTF8;
        #endregion
    }

    public enum VaultObjectType
    {
        /// <summary>
        /// Not Defined.
        /// </summary>
        NONE,
        /// <summary>
        /// Vault file object.
        /// </summary>
        FILE,
        /// <summary>
        /// Vault url object.
        /// </summary>
        URL,
        /// <summary>
        /// Urls or file requested in list operations(if IncludePathInObjData = 1).
        /// </summary>
        REQUESTEDFILE,
        /// <summary>
        /// Urls or file requested in list operations(if IncludePathInObjData = 1).
        /// </summary>
        REQUESTEDURL
    }

    public enum Status
    {
        /// <summary>
        /// Ok status.
        /// </summary>
        OK,
        /// <summary>
        /// Access denied.
        /// </summary>
        ACCESS_DENIED,
        /// <summary>
        /// Not found.
        /// </summary>
        NOT_FOUND,
        /// <summary>
        /// Already exists.
        /// </summary>
        EXISTS,
        /// <summary>
        /// Bad request.
        /// </summary>
        BAD_REQUEST,
        /// <summary>
        /// Directory not empty.
        /// </summary>
        DIRECTORY_NOT_EMPTY,
        /// <summary>
        /// Timeout.
        /// </summary>
        TIMEOUT,
        /// <summary>
        /// Unknown.
        /// </summary>
        UNKNOWN,
        /// <summary>
        /// Fatal error.
        /// </summary>
        FATAL,
        /// <summary>
        /// The object can neither be a file or an url.
        /// </summary>
        INVALID_OBJECT
    }

    /// <summary>
    /// Vault.Exception hides System.Exception inside this namespace. The message goes into
    /// m_sMessage, not into the base Message property.
    /// </summary>
    public class Exception : System.SystemException
    {
        #region Fields
        /// <summary>
        /// Status code.
        /// </summary>
        public Status m_eStatus;
        /// <summary>
        /// Status message.
        /// </summary>
        public string m_sMessage;
        #endregion

        #region Constructor
        /// <summary>
        /// Constructor of the exception class.
        /// </summary>
        /// <param name="p_eStatus">Status code.</param>
        /// <param name="p_sMessage">Status message.</param>
        internal Exception(Status p_eStatus, string p_sMessage)
        {
            m_eStatus = p_eStatus;
            m_sMessage = p_sMessage;
        }
        #endregion
    }

    /// <summary>
    /// The values are bit flags. ALL is 31, which is 1+2+4+8+16, meaning every flag. METADATA_ONLY
    /// is 15, which is ALL without CONTENT (16).
    /// </summary>
    [Flags]
    public enum OperationFlags
    {
        /// <summary>
        /// None.
        /// </summary>
        NONE = 0,
        /// <summary>
        /// File descriptor.
        /// </summary>
        FILE_DESCRIPTOR = 1,
        /// <summary>
        /// Description.
        /// </summary>
        DESCRIPTION = 2,
        /// <summary>
        /// Size.
        /// </summary>
        SIZE = 4,
        /// <summary>
        /// Content type.
        /// </summary>
        CONTENT_TYPE = 8,
        /// <summary>
        /// Content.
        /// </summary>
        CONTENT = 16,
        /// <summary>
        /// All.
        /// </summary>
        ALL = 31,
        METADATA_ONLY = 15
    };

    public class Utils
    {
        #region Public Methods
        /// <summary>
        /// Convert a status to its Vault status text.
        /// </summary>
        /// <param name="p_Status">Status to convert.</param>
        internal static string StatusToString(Status p_Status)
        {
            // FATAL, UNKNOWN and INVALID_OBJECT all fall to the final default text.
            if (p_Status == Status.OK)
            {
                return "NoError";
            }
            else if (p_Status == Status.ACCESS_DENIED)
            {
                return "AccessDenied";
            }
            else if (p_Status == Status.TIMEOUT)
            {
                return "TimeOut";
            }
            else if (p_Status == Status.NOT_FOUND)
            {
                return "NotFound";
            }
            else if (p_Status == Status.EXISTS)
            {
                return "FileExists";
            }
            else if (p_Status == Status.BAD_REQUEST)
            {
                return "BadRequest";
            }
            else if (p_Status == Status.DIRECTORY_NOT_EMPTY)
            {
                return "DirectoryNotEmpty";
            }
            else
            {
                return "Unkown status code";
            }
        }
        #endregion

        #region Private Methods


        /// <summary>
        /// Converts Vault generic action to HTTP method type for REST request.
        /// </summary>
        /// <param name="action">action constant </param>
        /// <returns>HTTP method type</returns>
        internal static HttpMethod_t VaultActionToHttpMethod(string action)
        {
            // Action names are compared with ordinal equality, so "Add" or "GET" would reach the
            // invalid-action throw.
            if (action.Equals(Constants.c_action_add) ||
                action.Equals(Constants.c_action_add_tags))
            {
                return HttpMethod_t.POST;
            }
            else if (action.Equals(Constants.c_action_modify))
            {
                return HttpMethod_t.PUT;
            }
            else if (action.Equals(Constants.c_action_get) ||
                action == (Constants.c_action_exists) ||
                action.Equals(Constants.c_action_list) ||
                action.Equals(Constants.c_action_get_metadata) ||
                action.Equals(Constants.c_action_get_tags))
            {
                return HttpMethod_t.GET;
            }
            else if (action.Equals(Constants.c_action_delete))
            {
                // Delete has no mapping here, so every DeleteRequest fails before it is sent.
                throw new Vault.Exception(
                    Status.FATAL, "HttpMethod_t doesn't define DELETE?"
                );
            }

            /// Unknown action supplied.
            throw new Vault.Exception(
                Status.FATAL, "Invalid action for Vault request."
            );
        }
        #endregion

        #region Public Structs
        /// <summary>
        /// DataContract names such as "Content-Type" are the JSON keys the service returns.
        /// Renaming a field is harmless, but changing a Name breaks parsing.
        /// </summary>
        [System.Runtime.Serialization.DataContractAttribute()]
        public class GetMetadataResult
        {
            /// <summary>
            /// Because of EmitDefaultValue=false, null strings and zero numbers are left out when
            /// this type is written.
            /// </summary>
            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Resource")]
            public string Resource = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Timestamp")]
            public int Timestamp;

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Created")]
            public int Created;

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Modified")]
            public int Modified;

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Title")]
            public string Title = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Summary")]
            public string Summary = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Tags")]
            public List<string> Tags = new List<string>();

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Custom")]
            public Dictionary<string, string> Custom = new Dictionary<string, string>();

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Content-Type", IsRequired = false)]
            public string ContentType = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Content-Length", IsRequired = false)]
            public int ContentLength;
        }

        [System.Runtime.Serialization.DataContractAttribute]
        public class SetMetadataArgs
        {
            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Resource")]
            public string Resource = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Timestamp")]
            public int Timestamp;

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Title")]
            public string Title = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Summary")]
            public string Summary = "";

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Tags")]
            public List<string> Tags = new List<string>();

            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false, Name = "Custom")]
            public Dictionary<string, string> Custom = new Dictionary<string, string>();
        }

        [System.Runtime.Serialization.DataContractAttribute()]
        public class Tag
        {
            /// <summary>
            /// Guid is left out when null, so a new tag is sent with only a Name and Color. Name
            /// and Color are always written, even if null.
            /// </summary>
            [System.Runtime.Serialization.DataMemberAttribute(EmitDefaultValue = false)]
            public string Guid;

            [System.Runtime.Serialization.DataMemberAttribute()]
            public string Name;

            [System.Runtime.Serialization.DataMemberAttribute()]
            public string Color;
        }

        public class GetResult
        {
            #region Properties

            /// <summary>
            /// Holds the raw body as returned by the data service.
            /// </summary>
            public System.Array Data
            {
                get;
                set;
            }

            public string ContentType
            {
                get;
                set;
            }

            public Int32 Size
            {
                get;
                set;
            }

            #endregion
        }
        #endregion

        #region Populate functions
        /// <summary>
        /// When addResource is false, Resource goes into the query string. Add and modify always
        /// pass true, because their resource is already in the path.
        /// </summary>
        internal static void PopulateRequestHelper(GetMetadataResult metadata, Dictionary<string, string> queryArguments,
            Dictionary<string, string> headers, bool addResource, bool isUrl)
        {
            if (!addResource)
            {
                queryArguments["Resource"] = metadata.Resource;
            }

            // Every header is set even when its value is empty. An empty title, for example, is
            // sent as an empty X-Vault-Title.
            headers["X-Vault-Title"] = metadata.Title;
            headers["X-Vault-Summary"] = metadata.Summary;
            queryArguments["Timestamp"] = metadata.Timestamp.ToString();
            // Tags are joined with commas. For example, ["a","b"] becomes "a,b", and an empty list
            // becomes an empty string.
            queryArguments["Tags"] = String.Join(",", metadata.Tags);
            headers["Content-Type"] = metadata.ContentType;
            // Content-Length comes from the metadata, not from the body, so it is sent as "0"
            // unless the caller sets it.
            headers["Content-Length"] = metadata.ContentLength.ToString();
        }
        #endregion

        /// <summary>
        /// Breaks an HttpWebRequest into a string as it would appear in raw HTTP.
        /// </summary>
        /// <param name="request">Request to show in raw format.</param>
        /// <returns>Request in raw format.</returns>
        public static string RequestToRaw(HttpWebRequest request)
        {
            // Writes only the start line and headers. The body is never included.
            StringWriter writer = new StringWriter();
            RequestWriteStartLine(request, writer);
            RequestWriteHeaders(request, writer);
            return writer.ToString();
        }

        private static void RequestWriteStartLine(HttpWebRequest request, StringWriter writer)
        {
            writer.Write(request.Method);
            writer.Write(" " + request.RequestUri);
            writer.WriteLine(" " + request.ProtocolVersion);
        }

        private static void RequestWriteHeaders(HttpWebRequest request, StringWriter writer)
        {
            foreach (string header in request.Headers.AllKeys)
            {
                writer.WriteLine(string.Format("{0}: {1}", header, request.Headers[header]));
            }

            writer.WriteLine();
        }

        /// <summary>
        /// Breaks an HttpWebResponse into a string as it would appear in raw HTTP.
        /// </summary>
        /// <param name="Response">Response to show in raw format.</param>
        /// <returns>Response in raw format.</returns>
        public static string ResponseToRaw(HttpWebResponse Response)
        {
            StringWriter writer = new StringWriter();
            ResponseWriteStartLine(Response, writer);
            ResponseWriteHeaders(Response, writer);
            return writer.ToString();
        }

        private static void ResponseWriteStartLine(HttpWebResponse Response, StringWriter writer)
        {
            writer.Write(Response.ProtocolVersion);
            // Writes the numeric code and then the enum name. For example: "1.1 404 NotFound".
            writer.Write(" " + (Int32)Response.StatusCode);
            writer.WriteLine(" " + Response.StatusCode);
        }

        private static void ResponseWriteHeaders(HttpWebResponse Response, StringWriter writer)
        {
            foreach (string header in Response.Headers.AllKeys)
            {
                writer.WriteLine(string.Format("{0}: {1}", header, Response.Headers[header]));
            }

            writer.WriteLine();
        }
    }
}
