/*
 * Carries the XML-serialized reply to an open-file dialog and rebuilds a file path from its path
 * and signature elements. It exposes its status, exception and message through the file dialog
 * response interface.
 */
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
  [Serializable]
  [XmlRoot]
  public class LaunchOpenDialogResponse : IcsServiceResponse, IFileDialogResponse
  {
    /// <summary>
    /// Whether to use the the specified document as default document or not.
    /// </summary>
    [XmlElement]
    public bool UseDocumentAsDefault { get; set; }

    [XmlElement]
    public string FileDescription { get; set; }

    [XmlElement]
    public string FileSignature { get; set; }

    [XmlElement("FilePath")]
    public string GuiFilePathWithNoExtension { get; set; }

    public FilePathInfo FilePath
    {
      get
      {
        // Null elements become empty text, so a missing signature still gives the extension "."
        // and the signature "txt" gives ".txt".
        var guiFilePathWithNoExtension = GuiFilePathWithNoExtension ?? string.Empty;
        string filePathExtension = "." + (FileSignature ?? string.Empty);

        FilePathInfo filePathInfo;
        GuiPath.TryParseFilePathInfo(guiFilePathWithNoExtension, filePathExtension, out filePathInfo);

        return filePathInfo;
      }
    }

    IcsServiceStatus IFileDialogResponse.Status => Status;

    Exception IFileDialogResponse.Exception => Exception;

    string IFileDialogResponse.Message => Message;
  }
}
