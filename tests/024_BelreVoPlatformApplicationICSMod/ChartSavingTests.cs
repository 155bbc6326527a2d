/*
 * Tests that the chart documents manager reports a failed save when the save service marks a file
 * unsaved, or when every chart given is read-only. SaveService is both the protocol factory and
 * the protocol, answering each document in a request with a file entry carrying one fixed success
 * flag. Resources and Folders fill the manager's other dependencies with empty values. SavedChart
 * builds a dirty, user-owned chart from a GUI path, and Manager wires all four dependencies, so
 * each test only picks the service's answer.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.DocumentInfoCache;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Service;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Model.Tests
{
    /// <summary>
    /// Saving charts through the chart documents manager: the save service answers for each file,
    /// and a file it did not save, or one that cannot be written, makes the save fail.
    /// </summary>
    public class ChartSavingTests
    {
        /// <summary>The save service: answers every file with the given success.</summary>
        private sealed class SaveService : IServiceProtocolFactory, IServiceProtocol<SaveChartDocumentsResponse>
        {
            private readonly bool _saved;
            public SaveService(bool saved) { _saved = saved; }

            public IServiceProtocol<TResponse> CreateProtocol<TResponse>() where TResponse : IcsServiceResponse, new()
            {
                // This object serves every response type; the cast goes through object because the
                // compiler cannot convert it directly, and at run time any response type other
                // than SaveChartDocumentsResponse throws InvalidCastException.
                return (IServiceProtocol<TResponse>)(object)this;
            }

            public SaveChartDocumentsResponse Execute(IcsServiceRequest request)
            {
                // Each answer echoes the document's path as ToStringWithSignature writes it, with
                // the same owner the chart carries.
                var files = ((SaveChartDocumentRequest)request).Documents.Select(d => new SaveChartDocumentsResponse.File
                {
                    FilePath = d.DocumentInfo.GuiFilePathInfo.ToStringWithSignature(),
                    Owner = "chartuser",
                    LastWriteTimeUtc = string.Empty,
                    Success = _saved,
                });
                // The overall status is always Success, so any failure must come from the per-file
                // Success flags.
                return new SaveChartDocumentsResponse { Status = IcsServiceStatus.Success, Files = files.ToList() };
            }
        }

        /// <summary>
        /// Every member yields null, false or an empty default, so a save that dereferenced one of
        /// the nulls would throw.
        /// </summary>
        private sealed class Resources : IStaticResourceManager
        {
            public ConfigurationInfo ConfigInfo { get; } = new ConfigurationInfo();
            public void FireSecondaryPayloads() { }
            public AnnotationListParser AnnotationList => null;
            public string SeriesLibraryXml => null;
            public bool UserSupportsSuperClientAccess => false;
            public string UserPropertyLabels { get; set; }
            public string LabelsXml => null;
            public string AppSettingsJson { get; set; }
            public BenchmarkMenus BenchmarkMenus => null;
            public CalendarConverter CalendarConverter => null;
            public ChartTypeDefinitionCollection ChartTypeBehaviors => null;
            public ReadOnlyDictionary<string, RightClickTransformation> RightClickTransformations => null;
            public FrequencyLimits GetIntradayLimits() { return null; }
        }

        private sealed class Folders : IDocumentInfoManager
        {
            /// <summary>
            /// Handlers are accepted and dropped, so no directory change ever reaches the manager.
            /// </summary>
            public event EventHandler<DirectoryChangedEventArgs> DirectoryChanged { add { } remove { } }
            public void QueueFoldersFetchJobs(IEnumerable<FilePathInfo> paths, bool invalidCache, bool invalidChildren = false) { }
            public FolderContent GetFolderContents(FilePathInfo path, bool invalidateCache) { return null; }
        }

        private static ChartDocument SavedChart(string guiPath)
        {
            FilePathInfo path;
            // A path that does not parse fails here, not as an empty path deeper in the save.
            Assert.True(GuiPath.TryParseFilePathInfo(guiPath, out path));
            // The document is marked Dirty, with the same owner the service's answer reports.
            return new ChartDocument(new DocumentInfo(path) { DocumentState = DocumentSaveState.Dirty, Owner = "chartuser" })
            {
                ChartType = ChartType.PRICE,
                Template = "<ALVATECChartTemplate><ChartType>Price</ChartType></ALVATECChartTemplate>",
            };
        }

        private static ChartDocumentsManager Manager(bool saved)
        {
            return new ChartDocumentsManager(new Resources(), new Folders(), new SaveService(saved), new DefaultLoggingService());
        }

        [Fact]
        public void SaveFailsWhenTheServiceDidNotSaveTheFile()
        {
            Exception error;
            // A new manager per call keeps the succeeding and failing saves from sharing state.
            Assert.True(Manager(true).SaveDocument(SavedChart("Client:/charts/acme.ICS_CHART"), out error));
            Assert.Null(error);

            Assert.False(Manager(false).SaveDocument(SavedChart("Client:/charts/acme.ICS_CHART"), out error));
            Assert.NotNull(error);
        }

        [Fact]
        public void SavingOnlyReadOnlyChartsFails()
        {
            Exception error;
            var readOnly = SavedChart("BelreVo:/charts/acme.ICS_CHART");
            // This root, unlike the Client: root above, makes the document read-only, and checking
            // that first ensures the failure below comes from read-only status.
            Assert.True(readOnly.DocumentInfo.IsReadOnly);

            // Even with a service that saves every file, a list holding only read-only charts
            // makes SaveDocuments return false with an error.
            Assert.False(Manager(true).SaveDocuments(new List<ChartDocument> { readOnly }, out error));
            Assert.NotNull(error);
        }
    }
}
