/*
 * Builds an AccessInfoViewModel over the admin service wrapper and checks a signed-in client's
 * access flags once loading has finished.
 */
using System.Threading;
using BelreVo.COIWidgets.CoiHook.SettingsManager;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.DataServices;
using Xunit;

namespace BelreVo.COIWidgets.CoiHook.Tests
{
    /// <summary>
    /// The settings manager's access rules, from the signed-in user's access codes that the admin service gives.
    /// </summary>
    [Collection("Sign-in")]
    public class AccessInfoTests
    {
        private static AccessInfoViewModel Load()
        {
            var access = new AccessInfoViewModel(new FdsAdminServiceWrapper(new AlvatecAdminService()));
            // ShowLoadScreen stays true while access data loads. The loop polls every 50 ms for up
            // to 200 tries, about ten seconds, and the assertion fails if loading has not finished
            // by then.
            for (int i = 0; i < 200 && access.ShowLoadScreen; i++)
                Thread.Sleep(50);
            Assert.False(access.ShowLoadScreen);
            return access;
        }

        [Fact]
        public void AClientGetsItsCodesButNoActiveGraphAndIsNoExecUser()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            try
            {
                // For a signed-in client, RT01 counts as non-exec access, and both Active Graph
                // and exec status are off.
                var access = Load();
                Assert.True(access.HasAccessAsNonExecUser("RT01"));
                Assert.False(access.IsActiveGraphAvailable);
                Assert.False(access.IsExecUser);
            }
            finally
            {
                StandInSignIn.SignOut();
            }
        }
    }
}
