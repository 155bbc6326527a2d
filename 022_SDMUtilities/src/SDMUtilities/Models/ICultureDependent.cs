namespace SDMUtilities.Models
{
    /// <summary>
    /// A value whose text is read by the culture's number format: its content is what the number
    /// format parser guesses the cultures from.
    /// </summary>
    public interface ICultureDependent
    {
        string CultureDependentContent { get; }
    }
}
