/*
 * Tests three clients of the core library. DataServiceClientTests sends search requests to the
 * logos service through a client built by DataServiceClientBuilder, checks the order in which its
 * interceptors run, and checks that a signed-out call gets 401. SharePointOnlineTests expects a
 * silent request with no account to fail as cancelled. FilesDownloaderTests gives the downloader a
 * handler that always answers 404 and checks that the batch reports false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.Clients.Downloads;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline;
using BelreVo.Office.Productivity.Core.Clients.SharePointOnline.Exceptions;
using BelreVo.Office.Productivity.Core.DataService;
using BelreVo.Office.Productivity.Core.DataService.Extensions;
using Newtonsoft.Json.Linq;
using Polly;
using Xunit;

namespace BelreVo.Office.Productivity.Core.Tests
{
    /// <summary>
    /// The logo connector's results carry a WPF image (PresentationCore), which Mono does not have: the
    /// data service client it and the SharePoint client stand on is tested against the logo service.
    /// </summary>
    public class DataServiceClientTests : IDisposable
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so every test starts signed in, and Dispose
        /// signs out afterwards even when an assertion fails.
        /// </summary>
        public DataServiceClientTests() => StandInSignIn.SignIn("jdoe", "123456");

        public void Dispose() => StandInSignIn.SignOut();

        /// <summary>
        /// Builds a GET request to the logos service's /v2/search path with the given query and a
        /// result limit of five, wrapped in the RequestContext that ExecuteRequestAsync takes.
        /// </summary>
        private static RequestContext Search(IExecutor executor, string query)
        {
            var request = executor.CreateRequest("logos", "/v2/search");
            request.HttpMethod = HttpMethod_t.httpGet;
            request.SetQueryParameter("query", query);
            request.SetQueryParameter("resultLimit", "5");
            return new RequestContext(request);
        }

        [Fact]
        public async Task Client_RunsItsInterceptorsInOrderAroundTheService()
        {
            IExecutor executor = new ExecutorClass();
            var seen = new List<string>();
            // The first interceptor records the service name going in and the status coming out.
            // The second sets a header in lowercase and reads it back under an uppercase key
            // through a case-insensitive dictionary. The Polly interceptor, added last, carries a
            // ten-second timeout policy.
            var client = new DataServiceClientBuilder(executor)
                .AddInterceptor(async (context, next, token) =>
                {
                    seen.Add("first " + context.Request.ServiceName);
                    var response = await next(context, token);
                    seen.Add("first got " + response.StatusCode);
                    return response;
                })
                .AddInterceptor(async (context, next, token) =>
                {
                    context.Request.SetHeader("fds-app-name", "tests");
                    seen.Add("second " + context.Request.GetHeadersDictionary(StringComparer.OrdinalIgnoreCase)["FDS-APP-NAME"]);
                    return await next(context, token);
                })
                .AddPollyInterceptor(Policy.TimeoutAsync<IResponse>(TimeSpan.FromSeconds(10.0)))
                .Build();

            var response = await client.ExecuteRequestAsync(Search(executor, "contoso"), CancellationToken.None);

            // The order shows the nesting: the first interceptor writes its entry before calling
            // next, the second runs inside that call, and the first sees the 200 only after the
            // inner interceptors and the service have returned.
            Assert.Equal(new[] { "first logos", "second tests", "first got 200" }, seen);
            var found = JArray.Parse(response.DataAsString);
            Assert.Equal(new[] { "Contoso Pharmaceuticals", "Contoso Bank" }, found.Select(l => (string)l["Name"]));
        }

        [Fact]
        public async Task Client_WithoutInterceptorsGivesTheServicesAnswer()
        {
            IExecutor executor = new ExecutorClass();
            var client = new DataServiceClientBuilder(executor).Build();

            // With no interceptors the response is the service's own answer; a query in capitals
            // still returns a result, and its first Id is checked.
            var response = await client.ExecuteRequestAsync(Search(executor, "FABRIKAM.COM"), CancellationToken.None);
            Assert.Equal("L-1004", (string)JArray.Parse(response.DataAsString)[0]["Id"]);

            // Signing out partway through makes the same client's next call come back as 401;
            // Dispose then signs out again.
            StandInSignIn.SignOut();
            Assert.Equal(401u, (await client.ExecuteRequestAsync(Search(executor, "contoso"), CancellationToken.None)).StatusCode);
        }
    }

    public class SharePointOnlineTests
    {
        /// <summary>
        /// No Microsoft account is signed in here (MSAL's token cache is empty): a silent request asks for
        /// no sign-in window and fails as cancelled, before it reaches the service.
        /// </summary>
        [Fact]
        public async Task SilentLatestVersionRequest_WithNoAccountSignedInIsCancelled()
        {
            var client = SharePointOnlineFactories.CreateSharePointOnlineClient();

            await Assert.ThrowsAsync<SharePointOnlineAuthenticationCanceledException>(() =>
                client.GetLatestVersionFileAsync("https://contoso.sharepoint.com/:p:/s/deals/EaB1", silent: true));
        }
    }

    public class FilesDownloaderTests
    {
        private class NotFoundHandler : HttpMessageHandler
        {
            protected override Task<HttpResponseMessage> SendAsync(HttpRequestMessage request, CancellationToken cancellationToken)
                => Task.FromResult(new HttpResponseMessage(HttpStatusCode.NotFound));
        }

        [Fact]
        public async Task AFailedDownloadMakesTheBatchReportFalse()
        {
            var folder = Path.Combine(Path.GetTempPath(), "downloader-tests-" + Guid.NewGuid().ToString("N"));
            // NotFoundHandler answers every request with 404 without touching the network, while
            // FileSystem writes to the real disk under a fresh temp folder named with a GUID.
            var downloader = new SharePointOnlineFilesDownloader(new HttpClient(new NotFoundHandler()), new FileSystem());

            var result = await downloader.DownloadSharePointFilesAsync(new[] { ("https://contoso.sharepoint.com/deck.pptx", Path.Combine(folder, "deck.pptx")) }, new Progress<(double, string)>());

            // Directory.Delete throws if the folder is missing, so the test also relies on the
            // downloader having created it. Deleting before the assertion removes the folder
            // whether or not the assertion then fails.
            Directory.Delete(folder, true);
            Assert.False(result);
        }
    }
}
