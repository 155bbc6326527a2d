namespace BelreVo.Platform.Application.ICS.Model.TemplatizerHelpers
{
    /// <summary>
    /// Describes class that will handle deserialization of ICS_Series from an object of T
    /// </summary>
    /// <typeparam name="T">Type used by FDSRT which the derived class can deserialized into an ICS_Series</typeparam>
    internal interface ISeriesDeserializer<in T>
    {
        /// <summary>
        /// Returns false when the input cannot be turned into a series; only a true result promises
        /// a usable icsSeries.
        /// </summary>
        bool TryDeserializeSeries(T input, out ICS_Series icsSeries);
    }
}
