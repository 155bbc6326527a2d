/*
 * Drives the static ServiceManager against a formula and data service that answers only after
 * StandInSignIn.SignIn, covering formula lookup, searched and paged formula lists, the insert-tab
 * source tree, identifier and entity lookups, and answer caching. A second class checks
 * PrimaryFailoverSecondaryServiceStrategy with a scripted ServiceBase, plus the JSON helpers
 * IntDecimalJsonConvert and ServiceResult.FromJson. ServiceManager keeps its cache and service
 * information in static state, so each test signs in, then resets, and signs out in Dispose. The
 * caching and no-service tests sign out mid-test to show what is still answered without a user.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.FuelService.Services;
using Xunit;

namespace BelreVo.TaskPane.FuelService.Tests
{
    /// <summary>
    /// Requests go through ServiceManager to the stand-in formula service (FuelSecure on the data
    /// service), which answers only a signed-in user. ServiceManager is static: each test resets it.
    /// </summary>
    [Collection("signed-in user")]
    public class ServiceManagerTests : IDisposable
    {
        /// <summary>
        /// Signing in comes before the reset because, as
        /// NothingIsAnsweredBeforeTheServiceInformationCanBeRead shows, a reset with no user leaves
        /// requests answered with an empty string.
        /// </summary>
        public ServiceManagerTests()
        {
            StandInSignIn.SignIn("jdoe", "123456");
            ServiceManager.Reset();
        }

        public void Dispose()
        {
            StandInSignIn.SignOut();
        }

        [Fact]
        public void AFormulaIsFetchedByAnyOfItsNamesWithItsArguments()
        {
            // The lowercase alias "price" resolves to the formula's canonical name P_PRICE.
            var formula = ServiceManager.GetFormula(new FormulaServiceArgs("price", false, null, false));

            Assert.True(formula.Loaded);
            Assert.Equal("P_PRICE", formula.Name);
            Assert.Equal(new[] { "START", "END", "FREQ" }, formula.DisplayOrder);
            Assert.Equal("FREQ", formula.Arguments["FREQ"].ID);
            Assert.Equal(new[] { "D", "W", "M", "Q", "Y" }, formula.Arguments["FREQ"].Values.Select(v => v.Output));
            // The request fills CurrentServiceInfo with the user who was signed in.
            Assert.Equal("jdoe", ServiceManager.CurrentServiceInfo.Username);
        }

        [Fact]
        public void AnUnknownFormulaComesBackNotLoaded()
        {
            // An unknown code is reported through Loaded being false rather than by an exception.
            Assert.False(ServiceManager.GetFormula(new FormulaServiceArgs("NO_SUCH_CODE", false, null, false)).Loaded);
        }

        [Fact]
        public void FormulaListsAreSearchedFilteredAndPaged()
        {
            // The free-text search is narrowed by the recommended filter down to a single formula.
            var search = new FormulaListServiceArgs("price") { BelrevoRecommended = true };
            Assert.Equal(new[] { "P_PRICE" }, ServiceManager.GetFormulaList(search).Formulas.Select(f => f.Name));

            // In comma-delimited mode each name is looked up on its own: spaces around names are
            // ignored, unknown names are dropped and the given order is kept.
            var named = new FormulaListServiceArgs("P_VOLUME, FWC_SEC_NAME, NO_SUCH_CODE");
            named.SetSearchModeEnum(FormulaListServiceArgs.SearchModeEnum.CommaDelimitedFormulas);
            Assert.Equal(new[] { "P_VOLUME", "FWC_SEC_NAME" }, ServiceManager.GetFormulaList(named).Formulas.Select(f => f.Name));

            // With Limit 2 and four matching formulas, the first page holds two and is not
            // Complete; NextPage(2) moves past them, and the second page holds the last two and is
            // Complete.
            var page = new FormulaListServiceArgs("P_PRICE") { Limit = 2 };
            var first = ServiceManager.GetFormulaList(page);
            page.NextPage(2);
            var second = ServiceManager.GetFormulaList(page);
            Assert.Equal(new[] { "P_PRICE", "P_PRICE_OPEN" }, first.Formulas.Select(f => f.Name));
            Assert.False(first.Complete);
            Assert.Equal(new[] { "P_PRICE_HIGH", "P_PRICE_LOW" }, second.Formulas.Select(f => f.Name));
            Assert.True(second.Complete);
        }

        [Fact]
        public void InsertTabSourcesBecomeATreeWithTheScreeningSourcesMergedIn()
        {
            var info = ServiceManager.GetInsertTabInfo(new InsertTabInfoService.InsertTabInfoArgsBase("Excel"));

            var sources = info.SourceList.Sources;
            // The screening source is merged in ahead of the sources the service returns.
            Assert.Equal(new[] { "Screening", "Prices", "Reference" }, sources.Select(s => s.Name));
            Assert.True(sources[0].IsScreening);
            Assert.False(sources[0].IsFql);
            var prices = sources[1];
            Assert.Equal("Prices and volumes", prices.Description);
            // A source can be both FQL and screening.
            Assert.True(prices.IsFql && prices.IsScreening);
            Assert.Equal(new[] { "Daily", "Intraday" }, prices.SubSources.Select(s => s.Name));
            Assert.True(prices.SubSources[0].IsScreening);
            Assert.False(prices.SubSources[1].IsScreening);
            // A sub-source keeps its own screening and enabled flags rather than inheriting its
            // parent's.
            Assert.False(prices.SubSources[1].Enabled);
            // Each sub-source points back to the very object that holds it.
            Assert.Same(prices, prices.SubSources[0].Parent);
            Assert.False(sources[2].IsScreening);
        }

        [Fact]
        public void IdentifiersGiveTheirCompaniesAndATextsNounsTheirEntities()
        {
            // A lowercase identifier is still classified.
            Assert.Equal("equity", ServiceManager.GetIdentifierType("acme-usa"));
            Assert.False(ServiceManager.IsValidIdentifier("NO-SUCH"));
            var company = ServiceManager.GetCompanyInfo(new CompanyInfoServiceArgs("GLBX-US", true));
            // The queried identifier comes back under a different canonical symbol, with its name
            // and typeahead category.
            Assert.Equal(new[] { "GLOBEX-US", "Globex Inc", "equity" }, new[] { company.Symbol, company.Name, company.InfoTypeaheadCategory });

            // Of the two words only one resolves to a security, so exactly one result comes back.
            var security = Assert.Single(ServiceManager.GetSecurityInfo(new SecurityInfoServiceArgs(new HashSet<string> { "ACME", "THE" })).Results);
            Assert.Equal(new[] { "ACME", "ACME-US", "Acme Corporation" }, new[] { security.Symbol, security.UniqueID, security.Name });

            var entities = ServiceManager.NamedEntityRecognition(new NamedEntityRecognitionServiceArgs(new HashSet<string> { "Globex", "Monday" }));
            // Named entity recognition returns one result per input word, and a word with no
            // entity still gets a result with empty Matches.
            Assert.Equal(new[] { "Globex", "Monday" }, entities.Results.Select(r => r.Symbol));
            var globex = Assert.Single(entities.Results[0].Matches);
            Assert.Equal(new[] { "GLOBEX-US", "equity", "GLOBEX-US" }, new[] { globex.UniqueID, globex.Type, globex.ExtraFields.Single() });
            Assert.Empty(entities.Results[1].Matches);
            // ReturnTypes name the ExtraFields of each match type, so a match's single extra field
            // is its ticker.
            Assert.Equal("Ticker", entities.ReturnTypes.Single(t => t.Name == "equity").ExtraFieldNames.Single());
        }

        [Fact]
        public void AnswersAreCachedForTheHoursTheRoutingGives()
        {
            // This call, made while signed in, fills the cache that the signed-out calls below
            // rely on.
            ServiceManager.GetFormula(new FormulaServiceArgs("P_VOLUME", false, null, false));
            StandInSignIn.SignOut();

            // get_formula is kept for an hour, get_formula_list not at all (its failure reaches the caller).
            Assert.True(ServiceManager.GetFormula(new FormulaServiceArgs("P_VOLUME", false, null, false)).Loaded);
            Assert.Throws<ServiceException>(() => ServiceManager.GetFormulaList(new FormulaListServiceArgs("P_VOLUME")));
            // ForceRefresh bypasses the cache, and the request is made with no user, so the
            // formula comes back not loaded instead of throwing like the uncached list request.
            var refreshed = new FormulaServiceArgs("P_VOLUME", false, null, false) { ForceRefresh = true };
            Assert.False(ServiceManager.GetFormula(refreshed).Loaded);
        }

        [Fact]
        public void NothingIsAnsweredBeforeTheServiceInformationCanBeRead()
        {
            StandInSignIn.SignOut();
            ServiceManager.Reset();

            // ServiceRequest returns the raw reply, which is an empty string when no service
            // information can be read, rather than an exception.
            Assert.Equal("", ServiceManager.ServiceRequest("get_formula", new FormulaServiceArgs("P_PRICE", false, null, false)));
        }
    }

    public class ServiceStrategyTests
    {
        /// <summary>
        /// Each Invoke dequeues the next scripted status and echoes the service name as its Result;
        /// an empty queue makes Dequeue throw InvalidOperationException, so an unexpected call
        /// fails differently from a ServiceException.
        /// </summary>
        private class ScriptedService : ServiceBase
        {
            public readonly Queue<ServiceResult.StatusType> Answers = new Queue<ServiceResult.StatusType>();
            public int Calls;

            public override ServiceResult Invoke(string serviceName, string input, ServiceInvokeOverrides.Overrides serviceOverrides, Action<string> progressCallbackAction)
            {
                Calls++;
                return new ServiceResult { Status = Answers.Dequeue(), Result = serviceName, StatusMessage = "scripted" };
            }
        }

        [Fact]
        public void FailoverSkipsAPrimaryThatFailedButNotOneThatDidNotImplementTheCall()
        {
            var primary = new ScriptedService();
            var secondary = new ScriptedService();
            var strategy = new PrimaryFailoverSecondaryServiceStrategy(primary, secondary, false);
            var overrides = new ServiceInvokeOverrides();

            // Trace: call 1 gets Unimplemented from primary and goes on to secondary, yet primary
            // is tried again; call 2 gets Error from primary and goes on to secondary; call 3
            // skips primary entirely, giving 2 primary and 3 secondary calls.
            primary.Answers.Enqueue(ServiceResult.StatusType.Unimplemented);
            primary.Answers.Enqueue(ServiceResult.StatusType.Error);
            for (int i = 0; i < 3; i++)
                secondary.Answers.Enqueue(ServiceResult.StatusType.Ok);
            for (int i = 0; i < 3; i++)
                Assert.Equal("call", strategy.Invoke("call", "{}", overrides, null).Result);
            Assert.Equal(2, primary.Calls);
            Assert.Equal(3, secondary.Calls);

            // Primary's queue is empty, so the ServiceException proves primary was skipped and the
            // secondary's Error reached the caller.
            secondary.Answers.Enqueue(ServiceResult.StatusType.Error);
            Assert.Throws<ServiceException>(() => strategy.Invoke("call", "{}", overrides, null));
        }

        [Fact]
        public void AFailedPrimaryWithNoSecondaryGivesAServiceException()
        {
            var primary = new ScriptedService();
            primary.Answers.Enqueue(ServiceResult.StatusType.Error);

            // A failed primary with no secondary has nowhere to go, so the error becomes a
            // ServiceException.
            Assert.Throws<ServiceException>(() => new PrimaryFailoverSecondaryServiceStrategy(primary, null, false).Invoke("call", "{}", new ServiceInvokeOverrides(), null));
        }

        [Fact]
        public void NumbersAreReadAsIntAndDecimalAndARepliesTextKeptWhenItIsNoEnvelope()
        {
            // Whole numbers come back as int rather than long, and fractions as decimal rather
            // than double.
            var values = IntDecimalJsonConvert.DeserializeObject<Dictionary<string, object>>("{\"count\": 3, \"share\": 0.1, \"name\": \"x\"}");
            Assert.Equal(3, values["count"]);
            Assert.Equal(0.1m, values["share"]);
            Assert.Equal("x", values["name"]);

            // Text that is not a result envelope is kept, trimmed, as the Result, while an
            // envelope object is read into its fields.
            Assert.Equal("[1,2]", ServiceResult.FromJson(" [1,2] ").Result);
            Assert.Equal(ServiceResult.StatusType.Ok, ServiceResult.FromJson("{\"Status\":\"Ok\",\"Result\":\"1\"}").Status);
        }
    }
}
