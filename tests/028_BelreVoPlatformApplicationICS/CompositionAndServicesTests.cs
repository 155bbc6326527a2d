/*
 * Composes the charting services from three assemblies into a MEF container and copies chosen
 * exports into a ServiceProvider with ExportService. It then drives the economic-analysis resample
 * protocol from request to fetched data. Each test gets a fresh container in which a
 * DefaultLoggingService is composed as ILoggingService; Dispose disposes the container and signs
 * out. Resample builds a two-series POST request and executes it through the factory pulled from
 * the container. Sign-in state decides the outcome: signed in, the user gets resampled FQL or a
 * refusal naming the series; signed out, an empty response.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using BelreVo.Interop.BelreVoUserInfo;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.EaTorvozoService;
using BelreVo.Platform.Application.ICS.General.IcsService;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;
using BelreVo.Platform.Application.ICS.Service;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Tests
{
    /// <summary>
    /// The services of the charting application composed as its populator composes them (one
    /// catalog per assembly, services pulled from the container into a service provider), and the
    /// economic-analysis service reached through them on the stand-in data service.
    /// </summary>
    [Collection("Sign-in")]
    public class CompositionAndServicesTests : IDisposable
    {
        private readonly CompositionContainer _container;
        private readonly ServiceProvider _services = new ServiceProvider();

        public CompositionAndServicesTests()
        {
            // One OptimizedAssemblyCatalog per assembly, each located through a type it defines,
            // are aggregated so exports from all three resolve in the same container.
            _container = new CompositionContainer(new AggregateCatalog(
                new OptimizedAssemblyCatalog(typeof(ObservableBase).Assembly),
                new OptimizedAssemblyCatalog(typeof(IHistoricalFetcher).Assembly),
                new OptimizedAssemblyCatalog(typeof(Globals).Assembly)));
            // Added directly as a value so that parts importing ILoggingService can be composed.
            _container.ComposeExportedValue<ILoggingService>(new DefaultLoggingService());
        }

        public void Dispose()
        {
            _container.Dispose();
            StandInSignIn.SignOut();
        }

        [Fact]
        public void ServicesExportedByTheAssembliesReachTheServiceProviderOnce()
        {
            // The string names a contract, so only that export is copied. For
            // IServiceProtocolFactory the provider is expected to hand back an
            // IcsServiceTorvozoProtocolFactory.
            _container.ExportService<IServiceProtocolFactory>(_services, "IServiceProtocolFactory+Torvozo");
            _container.ExportService<ClientMetadataProtocol>(_services);
            _container.ExportService<EaServiceTorvozoProtocolFactory>(_services);

            Assert.IsType<IcsServiceTorvozoProtocolFactory>(_services.GetService(typeof(IServiceProtocolFactory)));
            Assert.NotNull(_services.GetService(typeof(ClientMetadataProtocol)));
            Assert.NotNull(_services.GetService(typeof(EaServiceTorvozoProtocolFactory)));
            // Exporting the same type into the same provider a second time throws
            // InvalidOperationException, so each service reaches the provider once.
            Assert.Throws<InvalidOperationException>(() => _container.ExportService<EaServiceTorvozoProtocolFactory>(_services));
        }

        private EaServiceResponse<List<EaServiceChangeResampleResponse>> Resample(string frequency)
        {
            // The factory is taken from the container rather than the ServiceProvider, so this
            // path needs no prior ExportService call.
            var factory = _container.GetExportedValue<EaServiceTorvozoProtocolFactory>();
            var request = EaServiceChangeResampleRequest.CreatePostRequest();
            // Each item carries an FQL, a method (END for the price, SUM for the volume), two
            // further settings, the target frequency id and a series id. The series id labels that
            // item's result.
            request.AddResampleItem("P_PRICE(20230101,20231231,D)", "END", "NONE", "0", frequency, "S1");
            request.AddResampleItem("P_VOLUME(20230101,20231231)", "SUM", "NONE", "0", frequency, "S2");
            return factory.CreateProtocol<List<EaServiceChangeResampleResponse>>().Execute(request);
        }

        [Fact]
        public void EconomicSeriesAreResampledByTheEconomicAnalysisService()
        {
            StandInSignIn.SignIn("chartuser", "serial1");

            // Monthly resampling rewrites each FQL's frequency argument to M; the volume series,
            // which had no frequency argument, gains one. Results come back in request order,
            // matched by series id.
            var response = Resample(FrequencySetting.Monthly.ResolvedId);

            Assert.Equal(EaServiceStatus.Success, response.Status);
            Assert.Equal(new[] { "S1", "S2" }, response.ResponseData.Select(r => r.SeriesId));
            Assert.Equal("P_PRICE(20230101,20231231,M)", response.ResponseData[0].Fql);
            Assert.Equal("P_VOLUME(20230101,20231231,M)", response.ResponseData[1].Fql);

            // The resampled FQL is then fetched through a DataRequestGroup. The request is added
            // before Execute runs the group's FQL batch, and GetResult, keyed by the same request
            // object, yields twelve monthly values for the one-year span.
            var group = new DataRequestGroup();
            var monthly = new FqlRequest("ACME-US", response.ResponseData[0].Fql);
            group.AddRequest(monthly);
            new FqlFetcher(new DefaultLoggingService()).Execute(group.FqlGroup);
            Assert.Equal(12, group.GetResult(monthly).Count);
        }

        [Fact]
        public void RefusalsCarryTheServiceMessageOnlyWhenTheServiceNamesItsAudience()
        {
            StandInSignIn.SignIn("chartuser", "serial1");
            // While signed in, minute frequency is refused. The failure is meant for the user as
            // well as the log, and its message mentions the first series id.
            var refused = Resample(FrequencySetting.Minutes.ResolvedId);
            Assert.Equal(EaServiceStatus.Failure, refused.Status);
            Assert.Equal(MessageVisibility.LogAndError, refused.Visibility);
            Assert.Contains("S1", refused.Message);

            // Once signed out, the response is a failure carrying the fixed text Empty Response,
            // visible in the log only, with no response data.
            StandInSignIn.SignOut();
            var signedOut = Resample(FrequencySetting.Monthly.ResolvedId);
            Assert.Equal(EaServiceStatus.Failure, signedOut.Status);
            Assert.Equal("Empty Response", signedOut.Message);
            Assert.Equal(MessageVisibility.Log, signedOut.Visibility);
            Assert.Null(signedOut.ResponseData);
        }
    }
}
