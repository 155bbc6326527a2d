using BelreVo.Platform.Application.ICS.IO;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// <see cref="IcsServiceRequest"/> request for deleting a docuement from the desktop.
    /// </summary>
    public class DeleteDocumentRequest : IcsServiceRequest
    {
        #region Properties

        /// <summary>
        /// Gets or sets the <see cref="FilePathInfo"/> file path information string for a workstation file.
        /// </summary>
        public FilePathInfo GuiPathInfo { get; set; }

        /// <summary>
        /// The TORVOZO third pipe function.
        /// </summary>
        public override string Function
        {
            // Name of the function invoked through the third pipe.
            get { return "DeleteDocument"; }
        }

        /// <summary>
        /// Gets arguments for this request
        /// </summary>
        public override IDictionary<string, string> Arguments
        {
            get
            {
                // GuiPathInfo must be set, and its Signature non-null, or building these arguments
                // throws.
                IDictionary<string, string> args = new Dictionary<string, string>();

                // The volume and directory are joined with no separator, for example "Personal:" +
                // "/a/" gives "Personal:/a/".
                args["Directory"] = GuiPathInfo.Volume + GuiPathInfo.Directory;
                args["FileName"] = GuiPathInfo.Name;
                // The service takes the signature without its leading period, for example ".xmlss"
                // is sent as "xmlss".
                string signature = GuiPathInfo.Signature.TrimStart(GuiPath.SignatureSeparatorChar);
                args["FileSignature"] = signature;
                return args;
            }
        }
        #endregion
    }
}
