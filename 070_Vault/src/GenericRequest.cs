using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Vault
{
    /// <summary>
    /// Base class for all Vault requests. Subclasses set Resource, the body flag and the arguments
    /// in their constructors, and Client reads them back when sending.
    /// </summary>
    public abstract class GenericRequest
    {
        #region Fields
        internal byte[] m_content;
        internal bool m_doesWrite;
        public string Action;
        internal Dictionary<string, string> m_queryArguments = new Dictionary<string, string>();
        internal Dictionary<string, string> m_headers = new Dictionary<string, string>();
        internal string Resource;
        #endregion

        #region Constructors
        /// <summary>
        /// The parameterless constructor is private, so every request must state an action.
        /// </summary>
        private GenericRequest()
        { }

        public GenericRequest(string action)
        {
            Action = action;
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Returns the live dictionary, not a copy. Changes made after construction, such as
        /// OverwriteIfExists, are sent.
        /// </summary>
        internal Dictionary<string, string> GetHttpHeaders()
        {
            return m_headers;
        }

        internal Dictionary<string, string> GetQueryArguments()
        {
            return m_queryArguments;
        }

        /// <summary>
        /// When m_doesWrite is set, m_content must not be null, because a null byte array throws
        /// here.
        /// </summary>
        internal void WriteBody(Stream stream)
        {
            if (m_doesWrite)
            {
                stream.Write(m_content, 0, m_content.Length);
            }
        }

        internal string GetResourcePath()
        {
            // The leading slash is added only when Resource is non-empty. For example, "files/x"
            // becomes "/files/x".
            return string.IsNullOrEmpty(Resource) ? "" : "/" + Resource;
        }
        #endregion
    }

    public class GetRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the get document request.
        /// </summary>
        /// <param name="resource">Resource to return.</param>
        /// <param name="isUrl">True if it must read an url based on its name or false if reading a file based on its name.</param>
        /// <returns>Object representing this request.</returns>
        public GetRequest(string resource, bool isUrl) : base(Constants.c_action_get)
        {
            m_doesWrite = false;
            // The resource name is appended without any escaping, so slashes or commas in it
            // change the path.
            Resource = (isUrl ? "urls/" : "files/") + resource;
        }
        #endregion
    }

    public class GetMetadataRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the get metadata request.
        /// </summary>
        /// <param name="resources">Resources to return.</param>
        /// <returns>Object representing this request.</returns>
        public GetMetadataRequest(List<string> resources) : base(Constants.c_action_get_metadata)
        {
            m_doesWrite = false;
            // Several resources are fetched in one call with comma-separated names. For example,
            // ["a","b"] gives "metadata/a,b".
            Resource = "metadata/" + string.Join(",", resources);
        }

        public GetMetadataRequest(string resource) : base(Constants.c_action_get_metadata)
        {
            m_doesWrite = false;
            Resource = "metadata/" + resource;
        }
        #endregion
    }

    public class ListRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the list request.
        /// </summary>
        /// <returns>Object representing this request.</returns>
        public ListRequest() : base(Constants.c_action_list)
        {
            m_doesWrite = false;
            // Listing reuses the metadata endpoint with a wildcard, and the reply is parsed as a
            // metadata list.
            Resource = "metadata/*";
        }
        #endregion
    }

    public class ExistsRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the exists request.
        /// </summary>
        /// <param name="resource">Resource to return.</param>
        /// <returns>Object representing this request.</returns>
        public ExistsRequest(string resource) : base(Constants.c_action_exists)
        {
            m_doesWrite = false;
            // Existence is checked through metadata. ReadResponse sets Exists from the first
            // entry's Resource.
            Resource = "metadata/" + resource;
        }
        #endregion
    }

    public class DeleteRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the delete request.
        /// </summary>
        /// <param name="resource">Resource to return.</param>
        /// <param name="isUrl">True if it must delete an url based on its name or false if deleting a file based on its name.</param>
        /// <returns>Object representing this request.</returns>
        public DeleteRequest(string resource, bool isUrl) : base(Constants.c_action_delete)
        {
            m_doesWrite = false;
            Resource = (isUrl ? "urls/" : "files/") + resource;
        }
        #endregion
    }

    public class AddRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the add documents request.
        /// </summary>
        /// <param name="metadata">Metadata to be attached to the Vault file being stored.</param>
        /// <param name="content">Content of the Vault file being stored.</param>
        /// <returns>Object representing this request.</returns>
        public AddRequest(Utils.GetMetadataResult metadata, byte[] content) : base(Constants.c_action_add)
        {
            m_doesWrite = true;
            m_content = content;
            Resource = "files";
            // Passing true keeps Resource out of the query string. The isUrl argument is not used
            // by PopulateRequestHelper.
            Utils.PopulateRequestHelper(metadata, m_queryArguments, m_headers, true, false);
        }

        /// <summary>
        /// Constructor of the add url request.
        /// </summary>
        /// <param name="metadata">Metadata to be attached to the Vault url being stored.</param>
        /// <param name="url">URL being stored.</param>
        /// <returns>Object representing this request.</returns>
        public AddRequest(Utils.GetMetadataResult metadata, string url) : base(Constants.c_action_add)
        {
            m_doesWrite = true;
            // URLs are encoded as ASCII, so characters outside ASCII become '?' in the body.
            m_content = System.Text.Encoding.ASCII.GetBytes(url);
            Resource = "urls";
            Utils.PopulateRequestHelper(metadata, m_queryArguments, m_headers, true, true);
        }

        /// <summary>
        /// Determine whether the add docuemnts has to overwrite a file if it exists.
        /// </summary>
        /// <param name="value">True if force overwritting is comming or false if not.</param>
        public bool OverwriteIfExists
        {
            set
            {
                // This only adds a query flag, so it can be set at any time before SendRequest.
                m_queryArguments["OverwriteIfExists"] = (value) ? "1" : "0";
            }
        }
        #endregion
    }

    public class ModifyRequest : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the modify file request.
        /// </summary>
        /// <param name="metadata">Metadata of the file being modified.</param>
        /// <param name="content">Content of the file being modified.</param>
        /// <returns>Object representing this request.</returns>
        public ModifyRequest(Utils.GetMetadataResult metadata, byte[] content) : base(Constants.c_action_modify)
        {
            m_doesWrite = true;
            m_content = content;
            // The path is built from metadata.Resource, so it must be set. An empty value yields
            // "files/".
            Resource = "files/" + metadata.Resource;
            Utils.PopulateRequestHelper(metadata, m_queryArguments, m_headers, true, false);
        }

        /// <summary>
        /// Constructor of the modify url request.
        /// </summary>
        /// <param name="metadata">Metadata of the url being modified.</param>
        /// <param name="url">New url value of the fi,e being modified.</param>
        /// <returns>Object representing this request.</returns>
        public ModifyRequest(Utils.GetMetadataResult metadata, string url) : base(Constants.c_action_modify)
        {
            m_doesWrite = true;
            m_content = System.Text.Encoding.ASCII.GetBytes(url);
            Resource = "urls/" + metadata.Resource;
            Utils.PopulateRequestHelper(metadata, m_queryArguments, m_headers, true, true);
        }

        /// <summary>
        /// Determine whether the modify document must be created if it does not exist.
        /// </summary>
        /// <param name="value">True if force creation is enabled or false if not.</param>
        public bool CreateIfNotExists
        {
            set
            {
                m_queryArguments["CreateIfNotExists"] = (value) ? "1" : "0";
            }
        }
        #endregion
    }

    public class SetMetadata : GenericRequest
    {
        #region Constructors
        /// <summary>
        /// Constructor of the setMetadata request.
        /// </summary>
        /// <param name="args">Setmetadata args to apply to a Vault resource.</param>
        /// <returns>Object representing this request.</returns>
        public SetMetadata(Utils.SetMetadataArgs args) : base(Constants.c_action_modify)
        {
            m_doesWrite = true;
            System.Runtime.Serialization.Json.DataContractJsonSerializer v_JsonSerializer =
                new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(Utils.SetMetadataArgs));
            using (MemoryStream stream = new MemoryStream())
            {
                v_JsonSerializer.WriteObject(stream, args);
                m_content = stream.ToArray();
            }
            // The resource goes both into the path and into the Resource query argument.
            Resource = args.Resource;
            m_queryArguments["Resource"] = Resource;
        }
        #endregion
    }

    /// <summary>
    /// Represents an HTTP request to query Vault for Tags information.
    /// </summary>
    /// 
    public class GetTagsRequest : GenericRequest
    {
        /// <summary>
        /// Initializes a new instance of the GetTagsRequest class.
        /// </summary>
        /// <param name="csGuids">comma separated list of tag guids. Use "*" for all tags.</param>
        /// <returns>Object representing this request.</returns>
        public GetTagsRequest(string csGuids = "*") : base(Constants.c_action_get_tags)
        {
            m_doesWrite = false;
            // "*" requests all tags. Otherwise pass comma-separated tag guids.
            Resource = "tags/" + csGuids;
        }
    }

    /// <summary>
    /// Represents an HTTP request to add a tag to Vault.
    /// </summary>
    /// 
    public class AddTagRequest : GenericRequest
    {
        /// <summary>
        /// Initializes a new instance of the AddTagsrequest class.
        /// </summary>
        /// <param name="pTagToAdd">the tag to be added to Vault.</param>
        /// <returns>Object representing this request.</returns>
        public AddTagRequest(Utils.Tag pTagToAdd) : base(Constants.c_action_add_tags)
        {
            m_doesWrite = true;
            System.Runtime.Serialization.Json.DataContractJsonSerializer jsonSerializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(List<Utils.Tag>));

            using (MemoryStream stream = new MemoryStream())
            {
                // The service expects an array, so a single tag is wrapped in a one-element list.
                jsonSerializer.WriteObject(stream, new List<Utils.Tag> { pTagToAdd });
                m_content = stream.ToArray();
                Resource = "tags";
            }
        }
    }
}
