/*
 * Deserialization target whose XML root is CreateFolderResponse; it adds no serialized properties
 * beyond the base response.
 */
using System;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Service
{
    [Serializable]
    [XmlRoot("CreateFolderResponse")]
    public class CreatePersonalFolderResponse : IcsServiceResponse
    {
        #region Constants

        private const string RootElementName = "CreateFolderResponse";

        #endregion
    }
}
