/*
 * Groups the chart-list services: it builds the online file system content and the chartlist
 * documents manager from the service provider, stores the chart documents manager it is given, and
 * exposes the active chart and active chartlist through bound properties.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
    using System;

    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
    using Documents;
    using OnlineFileSystem;

    using IServiceProvider = System.IServiceProvider;

    public class ChartlistEngine : ModelObject, IDisposable
    {
        public OnlineFileSystemContent FileSystemContent { get; private set; }

        public ChartlistDocumentsManager ChartlistsMgr { get; private set; }

        public ChartDocumentsManager ChartsMgr { get; private set; }

        private bool IsDisposed { get; set; }

        public ChartlistEngine(IServiceProvider service, ControllerStateWrapper stateWrapper, ChartDocumentsManager chartsMgr)
        {
            FileSystemContent = new OnlineFileSystemContent(service);
            ChartlistsMgr = new ChartlistDocumentsManager(service);
            ChartsMgr = chartsMgr;
            _state = stateWrapper;

            // The bindings are keyed by property name on each source manager, and the Current*
            // getters read their values through these bindings.
            _currentChartDocument = BindProperty<ChartDocument>("ActiveChartDocument", chartsMgr);
            _currentChartlistDocument = BindProperty<ChartlistDocument>("ActiveChartlistDocument", ChartlistsMgr);
        }

        #region Properties

        public ChartDocument CurrentChartDocument { get { return _currentChartDocument.Value; } }
        public ChartlistDocument CurrentChartlistDocument { get { return _currentChartlistDocument.Value; } }

        /// <summary>
        /// Repeated calls do nothing after the first one. Only FileSystemContent is disposed here;
        /// neither documents manager is disposed.
        /// </summary>
        public void Dispose()
        {
            if (IsDisposed) { return; }

            FileSystemContent.Dispose();

            IsDisposed = true;
        }

        #endregion Methods

        private readonly BoundProperty<ChartDocument> _currentChartDocument;
        private readonly BoundProperty<ChartlistDocument> _currentChartlistDocument;
        private readonly ControllerStateWrapper _state;
    }
}
