/*
 * Holds the outcome of a single Vault request. Client.SendRequest creates one with the request's
 * action and calls ReadResponse once with the raw reply. ReadResponse checks the status and then
 * parses the body into the one field that matches the action, so the other result accessors stay
 * null. For addTags the body is trimmed of brackets and quotes (for example ["g1"] becomes g1) and
 * stored as the only Tag, whose Guid SetTag reads from GetTagsResult[0].
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

using BelreVo.Interop.DataService;

namespace Vault
{
    public class VaultResponse
    {
        #region Properties
        public string ErrorMessage
        {
            get;
            set;
        }

        public Int32 ErrorCode
        {
            get;
            set;
        }

        public bool Success
        {
            get;
            set;
        }

        /// <summary>
        /// Nullable so that it stays null for every action except exists, where ReadResponse sets
        /// it to true or false.
        /// </summary>
        public Boolean? Exists
        {
            get;
            set;
        }
        #endregion

        #region Fields
        /// <summary>
        /// Compared by string equality against the Constants action values to choose the parsing
        /// branch; an action with no branch leaves every result null but still marks Success.
        /// </summary>
        private string m_action;
        internal Utils.GetResult m_getResult;
        internal List<string> m_listResources;
        internal string m_addModifyResult;
        internal List<Utils.GetMetadataResult> m_metadata;
        internal List<Utils.Tag> m_tags;
        #endregion

        #region Result Accessors
        public List<string> ListResources
        {
            get
            {
                return m_listResources;
            }
        }

        public Utils.GetResult GetResult
        {
            get
            {
                return m_getResult;
            }
        }

        public string AddModifyResult
        {
            get
            {
                return m_addModifyResult;
            }
        }

        /// <summary>
        /// Represents the different Metadata associated with the requested objects.
        /// </summary>
        public List<Utils.GetMetadataResult> GetMetadataResult
        {
            get
            {
                return m_metadata;
            }
        }

        /// <summary>
        /// Represents the different tags available in Vault.
        /// </summary>
        public List<Utils.Tag> GetTagsResult
        {
            get
            {
                return m_tags;
            }
        }
        #endregion

        #region Constructors
        internal VaultResponse(string action)
        {
            m_action = action;
        }
        #endregion

        #region Internal Methods
        /// <summary>
        /// Reads the response based on the action received.
        /// </summary>
        /// <param name="response">Raw response from IDS to read.</param>
        internal void ReadResponse(IResponse response)
        {
            /// 200 is OK
            /// 201 is OK when asynchronous addDocuments is set
            if (response.StatusCode != 200 && response.StatusCode != 201)
            {
                // On any status other than 200 or 201 no result field is filled, so callers must
                // check Success before reading one; SetTag, for example, throws when the tag fetch
                // fails.
                this.Success = false;
                this.ErrorMessage = response.StatusText;
                this.ErrorCode = (Int32)response.StatusCode;
            }
            else
            {
                if (m_action == Constants.c_action_get)
                {
                    m_getResult = new Utils.GetResult();
                    m_getResult.Data = response.DataAsBinary;
                    m_getResult.ContentType = response.GetHeaderValue("Content-Type");
                    // Convert.ToInt32 turns a null header value into 0, and a non-numeric value
                    // throws a FormatException.
                    m_getResult.Size = Convert.ToInt32(response.GetHeaderValue("Content-Length"));
                }
                else if (m_action == Constants.c_action_list ||
                    m_action == Constants.c_action_exists ||
                    m_action == Constants.c_action_get_metadata)
                {
                    // The list, exists and getMetadata actions share one body shape, a JSON array
                    // of metadata objects, so one deserializer serves all three.
                    MemoryStream memStream = new MemoryStream(response.DataAsBinary as byte[]);
                    var jsonSerializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(List<Utils.GetMetadataResult>));
                    var resultObject = jsonSerializer.ReadObject(memStream);
                    m_metadata = resultObject as List<Utils.GetMetadataResult>;
                    if (m_action == Constants.c_action_exists)
                    {
                        // Needs at least one entry in the array; the resource counts as existing
                        // when that first entry has a non-empty Resource.
                        this.Exists = !string.IsNullOrEmpty(m_metadata[0].Resource);
                    }
                }
                else if (m_action == Constants.c_action_get_tags)
                {
                    // The body is a JSON array of tags, which SetTag searches by Name to find an
                    // existing tag's Guid.
                    MemoryStream memStream = new MemoryStream(response.DataAsBinary as byte[]);
                    var jsonSerializer = new System.Runtime.Serialization.Json.DataContractJsonSerializer(typeof(List<Utils.Tag>));
                    var resultObject = jsonSerializer.ReadObject(memStream);
                    m_tags = resultObject as List<Utils.Tag>;
                }
                else if (m_action == Constants.c_action_add_tags)
                {
                    // this return a guid of the tag added.
                    this.m_tags = new List<Utils.Tag> { new Utils.Tag { Guid = response.DataAsString.Trim(new char[] { '[', ']', '\"' }) } };
                }
                else if (m_action == Constants.c_action_add || m_action == Constants.c_action_modify)
                {
                    // The body text is kept as it is, with no parsing.
                    m_addModifyResult = response.DataAsString;
                }
                // Reached by every 200 or 201 reply, whether or not a branch parsed the body.
                this.Success = true;
            }
        }
        #endregion
    }
}
