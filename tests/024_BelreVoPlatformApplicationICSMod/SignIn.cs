using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// Tests that sign in to the stand-in data services run one at a time: sign-in is process-wide.
    /// </summary>
    [CollectionDefinition("Sign-in", DisableParallelization = true)]
    public class SignInCollection
    {
    }
}
