/*
 * Runs the quick reports' fuel service calls with a user signed in through StandInSignIn. The
 * constructor signs in and resets ServiceManager before each test, and Dispose signs out.
 * FuelServiceState builds a report state, either for the company report or for each keyword
 * listed. Its dialog view model's clicked ID shows whether the call ended normally (IDM_END) or
 * was cancelled (IDCANCEL). QRRequestsService answers a QRRequestsOpt by writing into the
 * request's own JSON content. The collection attribute keeps these tests from running alongside
 * the others in the same named collection.
 */
using System.Collections.Generic;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.FuelService;
using Newtonsoft.Json.Linq;
using Xunit;

namespace QuickReportUI.Tests
{
    /// <summary>
    /// The quick reports' services as QRUIAppImpl's engines run them ("fuelservice", "qrfuelservice",
    /// "qr_service"), on the stand-in formula service (FuelSecure on the data service), which answers
    /// a signed-in user only.
    /// </summary>
    [Collection("signed-in user")]
    public class QuickReportServiceTests : System.IDisposable
    {
        public QuickReportServiceTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            // Reset runs after each sign-in, so every test builds its state from ServiceManager's
            // reset state with the user already signed in.
            ServiceManager.Reset();
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        [Fact]
        public void TheCompanyReportStateCarriesTheSignedInUser()
        {
            var state = new FuelServiceState();
            state.GetNewState();

            Assert.Equal("IDM_END", state.DlgOptionViewModel.stClickedId);
            // The user name and serial number are the ones passed to SignIn in the constructor,
            // and the URL is the company report's.
            Assert.Equal("jdoe", state.State["USERNAME"]);
            Assert.Equal("123456", state.State["SERIAL_NUMBER"]);
            Assert.Equal("http://localhost:8085/quick-report/reports/company", state.State["URL"]);
        }

        [Fact]
        public void ReportStatesAreFetchedForTheKeywordsAndTheirServicesResolvedToUrls()
        {
            // With ResolveUrl set, each keyword's state carries a URL instead of a service name,
            // as the asserts below check: URL is present and SERVICE_NAME is absent.
            var state = new FuelServiceState { FuelKeywords = new List<string> { "Equity", "Fund" }, ResolveUrl = true };
            state.CallQRFuelService();

            Assert.Equal("IDM_END", state.DlgOptionViewModel.stClickedId);
            var equity = (Dictionary<string, object>)state.State["Equity"];
            Assert.Equal("http://localhost:8085/quick-report/reports/equity", equity["URL"]);
            Assert.False(equity.ContainsKey("SERVICE_NAME"));
            Assert.Equal("jdoe", equity["USERNAME"]);
            // There is one entry per keyword, so two keywords give two entries and nothing else is
            // added.
            Assert.Equal(2, state.State.Count);
        }

        [Fact]
        public void AReportWithoutAnAuthenticationMethodOrAnyKnownKeywordIsCancelled()
        {
            var bond = new FuelServiceState { FuelKeywords = new List<string> { "Equity", "Bond" }, ResolveUrl = true };
            // Adding Bond to Equity, which succeeds on its own in the previous test, is enough to
            // cancel the whole call.
            bond.CallQRFuelService();
            Assert.Equal("IDCANCEL", bond.DlgOptionViewModel.stClickedId);

            // Without ResolveUrl and with no known keyword, the call is cancelled too.
            var unknown = new FuelServiceState { FuelKeywords = new List<string> { "NoSuchReport" } };
            unknown.CallQRFuelService();
            Assert.Equal("IDCANCEL", unknown.DlgOptionViewModel.stClickedId);
        }

        [Fact]
        public void ARequestIsAnsweredByItsFuelServiceAndAMissingServiceNameByAnError()
        {
            // The request's content is filled in place: after the run, the same JObject holds a
            // Sources array.
            var request = new QRRequestsOpt { RequestKeyword = "sources", FuelServiceName = "insert_tab_info", RequestContent = new JObject { { "Application", "Excel" } } };
            new QRRequestsService(request).RunInvokeService();
            Assert.Equal("Prices", (string)request.RequestContent["Sources"][0]["Name"]);

            var nameless = new QRRequestsOpt { RequestKeyword = "formula", RequestContent = new JObject() };
            // With no FuelServiceName, the call still ends with IDM_END. The failure is reported
            // inside the content's result array as an E_FAIL code and an error text that names the
            // keyword.
            var service = new QRRequestsService(nameless);
            service.RunInvokeService();
            Assert.Equal("IDM_END", service.DlgOptionViewModel.stClickedId);
            Assert.Equal(ReturnValue.E_FAIL, (int)nameless.RequestContent["result"][0]["hr"]);
            Assert.Contains("no fuel service name available for formula", (string)nameless.RequestContent["result"][0]["stderr"]);
        }
    }
}
