/*
 * Holds the XML-serialized result of a save-as dialog: the target directory, name, signature,
 * description and a use-as-default flag. The status, exception and message come from the base
 * response and are exposed through IFileDialogResponse. FilePath rebuilds a path from the parts
 * each time it is read.
 */
namespace BelreVo.Platform.Application.ICS.Application.Services.FileDialog
{
    using System;
    using System.Xml.Serialization;

    using BelreVo.Platform.Application.ICS.IO;
    using BelreVo.Platform.Application.ICS.Service;

    [XmlRoot]
    [Serializable]
    public class LaunchSaveAsDialogResponse : IcsServiceResponse, IFileDialogResponse
    {
        [XmlElement]
        public bool UseDocumentAsDefault { get; set; }
        [XmlElement]
        public string FileDescription { get; set; }
        [XmlElement]
        public string FileDirectory { get; set; }
        [XmlElement]
        public string FileName { get; set; }
        [XmlElement]
        public string FileSignature { get; set; }

        public FilePathInfo FilePath
        {
            get
            {
                IO.FilePathInfo fInfo;
                // Directory and name are joined with no separator, so the directory must already
                // end with one. Leading dots are trimmed from the signature and one dot is added
                // back, so "xml" and ".xml" both give ".xml". FileSignature must not be null. The
                // TryParse result is not checked, and whatever the out value holds is returned.
                GuiPath.TryParseFilePathInfo(string.Concat(FileDirectory, FileName), string.Concat(".", FileSignature.TrimStart(new[] { '.' })), out fInfo);
                return fInfo;
            }
        }

        /// <summary>
        /// These explicit implementations pass the base members through, so the response satisfies
        /// the dialog interface without adding state.
        /// </summary>
        IcsServiceStatus IFileDialogResponse.Status { get { return base.Status; } }
        Exception IFileDialogResponse.Exception { get { return base.Exception; } }
        string IFileDialogResponse.Message { get { return base.Message; } }
    }
}
