/*
 * Pairs an editable piece value with a read-only creator name.
 */
namespace DMInterfaces
{
    public interface ICreatorAwareContent
    {
        string PieceValue { get; set; }
        string Creator { get; }

    }
}
