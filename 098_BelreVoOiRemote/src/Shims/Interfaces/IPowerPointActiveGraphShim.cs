namespace BelreVo.OiRemote.Shims.Interfaces
{
    /// <summary>
    /// Failure is reported by returning false, not by throwing.
    /// </summary>
    public interface IPowerPointActiveGraphShim
    {
        /// <summary>
        /// Converts Base64 string to Image and adds it to currently active Powerpoint Presentation.
        /// </summary>
        /// <param name="content">Base64 string.</param>
        /// <returns>true if the operation was successful, otherwise false.</returns>
        bool AddActiveGraph(string content);
    }
}
