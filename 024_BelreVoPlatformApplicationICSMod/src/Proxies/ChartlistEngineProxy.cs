using System;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Core;
using System.Diagnostics.Contracts;
using System.Linq;


namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// ChartlistEngine proxy. In addition to bound view-model properties, proxies expose domain knowledge about models.
    /// Use domain knowledge helps isolate the refactoring burden when models change.
    /// </summary>
    public class ChartlistEngineProxy : ModelProxy, IDisposable
    {
        /// <summary>
        /// The wrapped ChartlistEngine instance.
        /// </summary>
        private readonly ChartlistEngine _chartlistEngine;

        /// <summary>
        /// Bound properties. All properties that are directly bound from the model get this special treatment, reducing much boilerplate code in the future.
        /// </summary>
        private readonly BoundProperty<ChartDocument> _activeChart;

        /// <summary>
        /// The active chartlist
        /// </summary>
        private readonly BoundProperty<ChartlistDocument> _activeChartlist;           

        /// <summary>
        /// The Chartlist Document Manager
        /// </summary>
        public ChartlistDocumentsManager ChartlistsMgr;

        /// <summary>
        /// The Chart Document Manager
        /// </summary>
        public ChartDocumentsManager ChartsMgr;           

        /// <summary>
        /// The FileSystemContent
        /// </summary>
        public OnlineFileSystemContent FileSystemContent;
       
        /// <summary>
        /// The Active Chart
        /// </summary>
        public ChartDocument ActiveChart
        {
            get { return _activeChart.Value; }
        }

        /// <summary>
        /// The Active Chartlist
        /// </summary>
        public ChartlistDocument ActiveChartlist
        {
            get { return _activeChartlist.Value; }
        }               

        /// <summary>
        /// constructor
        /// </summary>
        /// <param name="clEngine">wrapped model object</param>
        /// <param name="coordinator">coordinator instance</param>
        /// <param name="proxyFactory">Proxy factory</param>
        public ChartlistEngineProxy(ChartlistEngine clEngine, ICoordinator coordinator, IProxyFactory proxyFactory) :
            base(clEngine, coordinator, proxyFactory)
        {
            _chartlistEngine = clEngine;
            // The managers and file system content are copied once, so later replacement on the
            // engine is not seen here.
            ChartlistsMgr = clEngine.ChartlistsMgr;
            ChartsMgr = clEngine.ChartsMgr;
            FileSystemContent = clEngine.FileSystemContent;
           
            // Bind to model properties
            _activeChart = BindProperty<ChartDocument>("ActiveChartDocument", _chartlistEngine);
            // The third argument binds under a name that differs from the model property name.
            _activeChartlist = BindProperty<ChartlistDocument>("ActiveChartlist", _chartlistEngine, "ActiveChartlistDocument");            
        }

        /// <summary>
        /// Dispose the underlying chartlistEngine.
        /// </summary>
        public void Dispose()
        {
            // Disposing the proxy disposes the engine it wraps, so the engine must not be used
            // through other references afterwards.
            _chartlistEngine.Dispose();
        }
    }
}
