/*
 * Carries the XML-serialized reply to a rename dialog and rebuilds the chosen file path from its
 * directory, name and signature elements.
 */
using System;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.IO;

namespace BelreVo.Platform.Application.ICS.Service
{
  [Serializable]
  [XmlRoot]
  public class LaunchRenameDialogResponse : IcsServiceResponse, IFileDialogResponse
  {
    /// <summary>
    /// Whether to use the the specified document as default document or not.
    /// </summary>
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
        FilePathInfo filePath;
        // Directory and name are joined as given. Leading dots are trimmed from the signature
        // before a single dot is prefixed, so "txt" and ".txt" both become ".txt".
        GuiPath.TryParseFilePathInfo(FileDirectory + FileName, "." + FileSignature.TrimStart('.'), out filePath);
        return filePath;
      }
    }

    IcsServiceStatus IFileDialogResponse.Status => Status;

    Exception IFileDialogResponse.Exception => Exception;

    string IFileDialogResponse.Message => Message;
  }
}
