using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{ 
    /// <summary>
    /// Represents response for <see cref="DeleteDocumentRequest"/>.
    /// </summary>
    [Serializable]
    [XmlRoot]
    public class DeleteDocumentResponse : IcsServiceResponse
    { }
}
