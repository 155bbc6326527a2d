namespace BelreVo.Platform.Application.ICS.Application.Converters
{
    /// <summary>
    /// Gives access to a converter's date format string, which can be changed after creation.
    /// </summary>
    internal interface IDateConverter
    {
        /// <summary>
        /// Gets or sets the date format.
        /// </summary>
        /// <value>The date format.</value>
        string DateFormat { get; set; }
    }
}
