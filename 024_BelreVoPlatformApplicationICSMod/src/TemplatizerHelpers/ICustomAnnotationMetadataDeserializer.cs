namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Template which allows for deserialization of <see cref="CustomAnnotationMetadata"/>
    /// </summary>
    /// <typeparam name="T">Type of object which the <see cref="CustomAnnotationMetadata"/> will be deserialized from</typeparam>
    internal interface ICustomAnnotationMetadataDeserializer<in T>
    {
        /// <summary>
        /// Method to deserialize a <see cref="CustomAnnotationMetadata"/> from an object of <see cref="T"/>
        /// </summary>
        /// <param name="input">Input to deserialize a <see cref="CustomAnnotationMetadata"/> from of type <see cref="T"/></param>
        CustomAnnotationMetadata DeserializeCustomAnnotations(T input);

        /// <summary>
        /// Method to try to deserialize a <see cref="CustomAnnotationMetadata"/> from of object of type <see cref="T"/>
        /// </summary>
        /// <param name="input">Input to deserialize a <see cref="CustomAnnotationMetadata"/> from of type <see cref="T"/></param>
        /// <param name="customAnnotations"><see cref="CustomAnnotationMetadata"/> which could have been deserialized from the <see cref="T"/>
        /// input (null if we were unsuccessful)</param>
        /// <returns>TRUE if we successfully deserialize the <see cref="CustomAnnotationMetadata"/> from a <see cref="T"/> object.
        /// False otherwise.</returns>
        bool TryDeserializeCustomAnnotations(T input, out CustomAnnotationMetadata customAnnotations);
    }
}
