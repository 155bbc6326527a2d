/*
 * Keeps at most one BatchingServices alive at a time, each with its own dispatcher thread.
 * CreateNewBatchingServices builds the thread, asks the factory for a service provider bound to
 * it, and wraps that provider in a BatchingServices. The instance's messages are forwarded to the
 * UI thread. DisposeBatchingServices must run before the next create, because create throws while
 * an instance is still held. Cancel forwards to whichever instance is current.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.Threading;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Interfaces;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    /// <summary>
    /// Manager object for BatchingServices, which is a special stateful
    /// service which can never be created more than once without destroying
    /// the prior BatchingServices.
    /// </summary>
    internal class BatchingServicesReferenceManager : ICancellable
    {
        /// <summary>
        /// Called once per CreateNewBatchingServices with the freshly made batch thread, so each
        /// instance gets a provider tied to its own thread.
        /// </summary>
        private readonly Func<AlvatecChartDispatcherThread, ServiceProvider> _batchingServicesFactory;
        private readonly IServiceProvider _uiServices;
        private readonly CancellationToken _cancellationToken;

        /// <summary>
        /// Non-null exactly while an instance is live; both the create guard and Cancel read it.
        /// </summary>
        private BatchingServices _instance;
        private AlvatecChartDispatcherThread _batchThread;
        internal BatchingServicesReferenceManager(
            [UIServices] IServiceProvider uiServices,
            Func<AlvatecChartDispatcherThread, ServiceProvider> batchingServicesFactory,
            CancellationToken token)
        {
            Contract.Requires(uiServices != null, "null != uiServices");
            Contract.Requires(batchingServicesFactory != null, "null != batchingServicesFactory");
            Contract.Requires(true, "null != token");

            _uiServices = uiServices;
            _batchingServicesFactory = batchingServicesFactory;
            _cancellationToken = token;
        }

        internal IBatchingServices CreateNewBatchingServices()
        {
            // Enforces the one-at-a-time rule: a second create without DisposeBatchingServices in
            // between fails here before any thread is made.
            if (_instance != null)
                throw new InvalidOperationException(
                    "Did not dispose the previous batching service before creating a new one");

            _batchThread = new AlvatecChartDispatcherThread("Batching Service");
            var batchingProvider = _batchingServicesFactory(_batchThread);

            _instance = new BatchingServices(
                batchingProvider,
                msg => {
                    // Both services are resolved inside the callback, on each message, rather than
                    // once at construction.
                    var messenger = _uiServices.GetServiceOrThrow<GalaSoft.MvvmLight.Messaging.IMessenger>();
                    // The send is marshalled onto the UI thread and uses msg.JobId as the
                    // MvvmLight messenger token, so only recipients registered for that job id
                    // receive it.
                    _uiServices.GetServiceOrThrow<ICoordinator>().ScheduleOnUI(
                        () => messenger.Send(msg, msg.JobId));
                }, _cancellationToken);

            return _instance;
        }

        internal void DisposeBatchingServices()
        {
            // Dispose is dispatched onto the batch thread itself, so it has to happen before that
            // thread is disposed on the next line.
            _batchThread.Invoke((cw) => _instance.Dispose());
            _batchThread.Dispose();
            // Clearing the reference re-enables CreateNewBatchingServices and turns Cancel into a
            // no-op.
            _instance = null;
        }

        public void Cancel()
        {
            if (_instance != null)
                _instance.Cancel();
        }
    }
}
