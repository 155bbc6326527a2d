/*
 * Declares an empty class whose only member is a parameterless constructor.
 */
namespace BelreVo.Platform.Initializer
{
    public class InitializerStub
    {
        public InitializerStub()
        {
        }
    }
}
