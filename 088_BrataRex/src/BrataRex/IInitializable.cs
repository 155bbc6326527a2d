/*
 * Contract for objects initialised from an untyped parameter array, returning a bool.
 */
namespace BrataRex
{
    public interface IInitializable
    {
        bool Init(object[] parameters);
    }
}
