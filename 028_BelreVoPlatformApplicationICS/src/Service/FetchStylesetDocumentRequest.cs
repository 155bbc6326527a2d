using BelreVo.Platform.Application.ICS.IO;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Represents a request for the stylesheet on the desktop.
    /// </summary>
    public class FetchStylesetDocumentRequest : IcsServiceRequest, IWorkstationFileServiceRequest
    {
        #region Property

        /// <summary>
        /// Name of the function invoked through the third pipe.
        /// </summary>
        public override string Function
        {
            get { return "FetchStylesetDocument"; }
        }
        #endregion Properties

        #region Members

        /// <summary>
        /// Stored with any ".XMLSS" signature removed, so Arguments sends the path without the
        /// extension.
        /// </summary>
        private readonly FilePathInfo _stylesetPath;
        #endregion Members

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="FetchStylesetDocumentRequest"/> class.
        /// </summary>
        /// <param name="stylesetPath">Path of the Styleset in the BelreVo Gui tool.</param>
        public FetchStylesetDocumentRequest(FilePathInfo stylesetPath)
        {
            // Remove ".xmlss" signature
            _stylesetPath = FilePathInfo.RemoveSignatureFromName(stylesetPath, ".XMLSS");
        }
        #endregion

        #region IcsServiceRequest Members

        /// <inheritdoc/>
        /// <remarks>
        /// A dictionary with the argument PATH.
        /// </remarks>
        public override IDictionary<string, string> Arguments
        {
            get
            {
                return new Dictionary<string, string>
                {
                    { "PATH", _stylesetPath.ToString() }
                };
            }
        }
        #endregion

        #region IWorkstationFileServiceRequest Members

        /// <inheritdoc/>
        public IEnumerable<string> WorkstationFileNames
        {
            get
            {
                // If our file being requested is Carbon.xmlss, it is stored with
                // the file name ic_carbon
                var fileNames = new List<string>();
                // Only stylesets at the root of the BelreVo or Ics_charts volume are read from
                // local files; any other path yields one empty file name.
                if (GuiPath.IsInBelreVoOrIcsChartsDirectory(_stylesetPath) &&
                    GuiPath.IsAtRootOfVolume(_stylesetPath))
                {
                    // Add the signature if it exists.
                    var fileName = _stylesetPath.Name + _stylesetPath.Signature;
                    // The check is made on name plus signature, so "Carbon.XMLSS" maps to the
                    // local file name "ic_carbon.xmlss" whatever its case.
                    if (fileName.Equals("carbon.xmlss", System.StringComparison.OrdinalIgnoreCase))
                    {
                        fileNames.Add("ic_carbon.xmlss");
                    }
                    else
                    {
                        fileNames.Add(fileName);
                    }
                }
                else
                {
                    fileNames.Add(string.Empty);
                }

                return fileNames;
            }
        }
        #endregion
    }
}
