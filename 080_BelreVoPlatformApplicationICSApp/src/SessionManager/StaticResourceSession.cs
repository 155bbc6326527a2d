/*
 * Wraps a StaticResourceManager so that resource reads go through GetterWrapper with one shared
 * cancellation token. The first exception from any wrapped getter cancels that token and signals a
 * critical fault to the listener. It is then passed to LogExceptionAndRethrow with a factory for
 * StaticResourceManagerException. After that, every wrapped getter fails at the token check, and
 * IsFaulted reports true. Setters and FireSecondaryPayloads call the backing object directly,
 * outside this mechanism.
 */
using System;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Threading;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.General.ChartTypeBehavior;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.SessionManager
{
    internal class StaticResourceSession : IStaticResourceManager
    {
        /// <summary>
        /// The logger is named after StaticResourceManager, not after this class.
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(StaticResourceManager));
        private readonly StaticResourceManager _backingObject;
        /// <summary>
        /// Never reset once cancelled, so a session stays faulted for the rest of its life.
        /// </summary>
        private readonly CancellationTokenSource _panicButton;
        private readonly IFaultListener _faultListener;

        internal StaticResourceSession( StaticResourceManager backingObject
                                      , IFaultListener faultListener)
        {
            Contract.Requires(backingObject != null);
            Contract.Requires(faultListener != null );

            _panicButton = new CancellationTokenSource();

            _backingObject = backingObject;

            _faultListener = faultListener;
        }

        /// <summary>
        /// After a fault, ThrowIfCancellationRequested throws OperationCanceledException into the
        /// same catch block. Each later call therefore cancels again, which changes nothing, and
        /// signals the fault listener again with that exception.
        /// </summary>
        private T GetterWrapper<T>(Func<CancellationToken, T> getterFunc)
        {
            try
            {
                _panicButton.Token.ThrowIfCancellationRequested();
                return getterFunc(_panicButton.Token);
            }
            catch (Exception e)
            {
                Panic(e);

                Log.LogExceptionAndRethrow( e.Message
                                          , e
                                          , (s, m) => new StaticResourceManagerException(s, m));

                // Returns default(T) only if the logging call returns instead of throwing.
                return default(T);
            }
        }

        private void Panic(Exception e)
        {
            _panicButton.Cancel();
            _faultListener.SignalCriticalFault(e);
        }


        public void FireSecondaryPayloads()
        {
            _backingObject.FireSecondaryPayloads();
        }

        public AnnotationListParser AnnotationList
        {
            get { return GetterWrapper(_backingObject.CancellableAnnotationlist); }
        }

        public string SeriesLibraryXml
        {
            get { return GetterWrapper(_backingObject.CancellableSeriesLibraryXml); }
        }

        public ConfigurationInfo ConfigInfo
        {
            get
            {
                // These lambdas ignore the token. ConfigInfo, UserPropertyLabels and
                // AppSettingsJson get the fault check before the read but cannot be cancelled
                // during it.
                return GetterWrapper(t => _backingObject.ConfigInfo);
            }
        }

        public bool UserSupportsSuperClientAccess
        {
            get { return GetterWrapper(_backingObject.CancellableUserSupportsSuperClientAccess); }
        }

        public string UserPropertyLabels
        {
            get { return GetterWrapper(t => _backingObject.UserPropertyLabels); }
            // Bypasses GetterWrapper, so there is no fault check, and a failure here does not mark
            // the session faulted.
            set { _backingObject.UserPropertyLabels = value; }
        }

        public string LabelsXml
        {
            get { return GetterWrapper(_backingObject.CancellableLabelXmlParser); }
        }

        public string AppSettingsJson
        {
            get { return GetterWrapper(t => _backingObject.AppSettingsJson); }
            set { _backingObject.AppSettingsJson = value; }
        }

        public BenchmarkMenus BenchmarkMenus
        {
            get { return GetterWrapper(_backingObject.CancellableBenchmarkMenus);}
        }

        public CalendarConverter CalendarConverter
        {
            get { return GetterWrapper(_backingObject.CancellableCalendarConverter); }
        }

        public ChartTypeDefinitionCollection ChartTypeBehaviors
        {
            get { return GetterWrapper(_backingObject.CancellableChartTypeBehaviors); }
        }

        public ReadOnlyDictionary<string, RightClickTransformation> RightClickTransformations
        {
            get { return GetterWrapper(_backingObject.CancellableRightClickTransformations); }
        }

        public FrequencyLimits GetIntradayLimits()
        {
            return GetterWrapper(_backingObject.CancellableIntradayLimits);
        }

        /// <summary>
        /// Becomes true as soon as any wrapped getter has failed.
        /// </summary>
        public bool IsFaulted
        {
            get
            {
                return _panicButton.IsCancellationRequested;
            }
        }
    }
}
