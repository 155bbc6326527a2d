/*
 * Tests the user-information services against a user that each test signs in through
 * StandInSignIn. It covers effective credentials, administration user info, access codes,
 * super-client data, and the error raised when nobody is signed in. xUnit disposes the class after
 * every test, so Dispose signs out and no test inherits another's session.
 */
using System;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.DataServices;
using Xunit;

namespace BelreVo.Platform.DataServices.Tests
{
    /// <summary>
    /// The stand-in data service answers only a signed-in user; these tests sign in themselves.
    /// The service's cache is shared, so each call asks for a fresh answer (maximum age zero).
    /// </summary>
    [Collection("signed-in user")]
    public class UserInformationTests : IDisposable
    {
        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        [Fact]
        public void CredentialsAreEmptyWhenSignedOutAndTheUserOnceSignedIn()
        {
            var service = new BelreVoUserCredentialsService();
            // While signed out, credentials come back with an empty user name instead of an
            // exception.
            Assert.Equal("", service.GetEffectiveCredentials().UserName);

            StandInSignIn.SignIn("jdoe", "123456");

            var credentials = service.GetEffectiveCredentials();
            Assert.Equal("jdoe", credentials.UserName);
            Assert.Equal("123456", credentials.Serial);
            Assert.Equal(CredentialsType.Actual, credentials.CredentialsType);
        }

        [Fact]
        public void UserInfoComesFromTheSignedInUsersAdministrationData()
        {
            StandInSignIn.SignIn("jdoe", "123456");

            var info = new AlvatecAdminService().GetUserInfo(TimeSpan.Zero);

            Assert.Equal("Jane", info.FirstName);
            Assert.Null(info.MiddleName);
            // The user name is expected in upper case, though the sign-in used lower case.
            Assert.Equal("JDOE", info.User);
            Assert.Equal("123456", info.Serial);
            Assert.False(info.IsEmployee);
            Assert.Equal(RealTimeStatusModes.LoggedIn, info.RealTimeStatus);
        }

        [Fact]
        public void AccessCodesFollowTheEmployeeRule()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            var service = new AlvatecAdminService();
            var client = service.GetCAccessInfo(TimeSpan.Zero);
            Assert.True(client.HasCode("RT01"));
            Assert.False(client.HasCode("XX99"));
            Assert.Equal(new[] { "ACME" }, service.GetSuperClientInfo().SuperClientNames);

            // Signing in as a second user on the same service object changes the answers, since
            // each call asks afresh. This user is expected to have XX99 but not 00SC, and no
            // super-client access.
            StandInSignIn.SignIn("asmith", "654321");
            var employee = service.GetCAccessInfo(TimeSpan.Zero);
            Assert.True(employee.HasCode("XX99"));
            Assert.False(employee.HasCode("00SC"));
            Assert.False(service.GetSuperClientInfo().HasSuperClientAccess);
        }

        [Fact]
        public void SignedOutRequestsFailWithTheStatus()
        {
            var error = Assert.Throws<AlvatecAdminException>(() => new AlvatecAdminService().GetUserInfo(TimeSpan.Zero));

            // The status text sits two levels deep: the AlvatecAdminException wraps an exception
            // whose own inner exception carries the 401 message.
            Assert.Contains("401", error.InnerException.InnerException.Message);
        }
    }
}
