/*
 * Keeps the display state of one batch job's progress monitor, which changes only through
 * BatchJobMessage notifications sent by the messenger with that job's id as token. The constructor
 * checks its inputs, registers for those messages and creates the observable backing properties
 * with their starting values. ProcessMessage routes each message by status to a handler that sets
 * the status text, the progress and counts, or the error text. Completion and cancellation run the
 * supplied close command instead.
 */
using System;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Core;
using GalaSoft.MvvmLight.Messaging;
using BelreVo.Platform.Application.ICS.Batching;

namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication
{
    public class BatchJobMonitorViewModel : ViewModelBase
    {
        #region Private Fields

        /// <summary>
        /// JobFailed is derived from ErrorMessage rather than set directly; see the constructor's
        /// last step.
        /// </summary>
        readonly TransformedProperty<string, bool> _jobFailed; 
    
        readonly ObservableProperty<string> _statusMessage;
        readonly ObservableProperty<string> _errorMessage;
        /// <summary>
        /// ChartCount and PageCount are filled separately, and each Executing message updates only
        /// one of them, chosen by its CountType.
        /// </summary>
        readonly ObservableProperty<int>  _chartCount;  
        readonly ObservableProperty<int> _pageCount; 
        readonly ObservableProperty<int> _progressPercentage;
        readonly ObservableProperty<BatchJobType> _jobType;
        #endregion
        #region Public Properties

        public const string JobFailedPropertyName = "JobFailed";
        /// State of the job to determine if it failed or not.
        public bool  JobFailed { get { return _jobFailed.Value; } }
        public string StatusMessage
        {
            get { return _statusMessage.Value; }
            private set { _statusMessage.Value = value; }
        }

        /// <summary>Property name for the <see cref="ChartCount"/> property.</summary>
        public const string ChartCountPropertyName = "ChartCount";
        public int ChartCount
        {
            get { return _chartCount.Value; }
            private set { _chartCount.Value = value; }
        }

        public const string PageCountPropertyName = "PageCount";
        public int PageCount
        {
            get { return _pageCount.Value; }
            private set { _pageCount.Value = value; }
        }
        public const string JobTypePropertyName = "JobType";
        public BatchJobType JobType
        {
            get { return _jobType.Value; }
            private set { _jobType.Value = value; }
        }

        /// <summary>Property name for the <see cref="ProgressPercentage"/> property.</summary>
        public const string ProgressPercentagePropertyName = "ProgressPercentage";
        public int ProgressPercentage
        {
            get { return _progressPercentage.Value; }
            private set { _progressPercentage.Value = value; }
        }


        public const string ErrorMessagePropertyName = "ErrorMessage";
        public string ErrorMessage
        {
            get { return _errorMessage.Value; }
            private set { _errorMessage.Value = value; }
        }

        public ICommand CloseMonitorCommand { get; set; }

        /// <summary>
        /// JobId comes from a non-nullable constructor argument, so once construction finishes this
        /// is always true.
        /// </summary>
        bool JobIsInitialized { get { return JobId.HasValue; } }
        private int? JobId { get; set; }
        #endregion

        #region Constructor

        /// <summary>Constructor for <see cref="BatchJobMonitorViewModel"/>.</summary>
        /// <param name="services">The <see cref="IServiceProvider"/>.</param>
        /// <exception cref="ArgumentNullException"><c>closeJobMonitorCmd</c> is <c>null</c>.</exception>
        public BatchJobMonitorViewModel(IServiceProvider services, ICommand closeJobMonitorCmd, int jobId) : base(services)
        {
            // The command is checked before the messenger lookup, so a null command is reported
            // even when the messenger service is also missing.
            if (closeJobMonitorCmd == null)
                throw new ArgumentNullException("closeJobMonitorCmd");

            IMessenger messenger = Services.GetService<IMessenger>();
           
            if (messenger == null)
                throw new InvalidOperationException(IcsApplicationStrings.MessengerServiceRequiredError);

            CloseMonitorCommand = closeJobMonitorCmd;
            JobId = jobId;
            // With jobId as the token, only messages sent for this same job id reach
            // ProcessMessage, and messages for other jobs are not delivered to this instance.
            messenger.Register<BatchJobMessage>(this, jobId, msg => ProcessMessage(msg));

            // The status shows Initializing... until an Initialized message replaces it with the
            // export or print text.
            _statusMessage = CreateProperty<string>("StatusMessage", "Initializing...");
            _chartCount = CreateProperty<int>(ChartCountPropertyName, 0);
            _pageCount = CreateProperty<int>(PageCountPropertyName, 0);
            _progressPercentage = CreateProperty<int>(ProgressPercentagePropertyName, 0);
            _jobType = CreateProperty<BatchJobType>(JobTypePropertyName, default(BatchJobType));
            _errorMessage = CreateProperty<string>(ErrorMessagePropertyName, string.Empty);
            // JobFailed starts false because ErrorMessage starts as string.Empty; any other error
            // text, including null, makes the lambda return true.
            _jobFailed = TransformProperty<string, bool>(JobFailedPropertyName, this, msg => msg != string.Empty, ErrorMessagePropertyName);
        }
        #endregion
        #region Private Methods
        /// <summary>
        /// Unknown statuses throw NotImplementedException from inside the messenger callback.
        /// Completed and Cancelled both close the monitor, while Failed only records the error, so
        /// the monitor stays open with JobFailed true.
        /// </summary>
        void ProcessMessage(BatchJobMessage msg)
        {
            switch (msg.JobStatus)
            {
                case BatchJobMessage.JobStatusType.Initialized:
                    OnJobInit(msg);
                    break;
                case BatchJobMessage.JobStatusType.Executing:
                    OnJobPending(msg);
                    break;
                case BatchJobMessage.JobStatusType.Completed:
                    OnJobCompleted();
                    break;
                case BatchJobMessage.JobStatusType.Cancelled:
                    OnJobCancelled(msg);
                    break;
                case BatchJobMessage.JobStatusType.Failed:
                    OnJobFailed(msg);
                    break;
                default:
                    throw new NotImplementedException();
            }
        }
        void OnJobInit(BatchJobMessage msg)
        {
            // JobType is stored before the switch, so a type other than Export or Print is still
            // kept when the exception is thrown.
            JobType = msg.JobType;

            switch (JobType)
            {
                case BatchJobType.Export:
                    StatusMessage = "Exporting Charts... ";
                    break;
                case BatchJobType.Print:
                    StatusMessage = "Printing Charts... ";
                    break;
                default:
                    throw new NotImplementedException();
            }
        }
        void OnJobPending(BatchJobMessage msg)
        {

            // Example: an Executing message with ProgressPercentage 40, CountType Page and Count 3
            // sets ProgressPercentage to 40 and PageCount to 3, leaving ChartCount at its last
            // value.
            ProgressPercentage = msg.ProgressPercentage;

            switch (msg.CountType)
            {
                case BatchJobMessage.JobCountType.Chart:
                    ChartCount = msg.Count;
                    break;
                case BatchJobMessage.JobCountType.Page:
                    PageCount = msg.Count;
                    break;
                 default:
                     throw new NotSupportedException(msg.CountType.ToString());
            }
        }
        private void OnJobCompleted()
        {
            CloseMonitor();
        }
        private void OnJobFailed(BatchJobMessage msg)
        {
            // Nothing else changes here: the status text, counts and progress keep the values from
            // the last Executing message.
            ErrorMessage = msg.ErrorMessage;
        }
        private void OnJobCancelled(BatchJobMessage msg)
        {
            CloseMonitor();
        }

        void CloseMonitor()
        {
            // If the command reports it cannot run with a null parameter, nothing happens and the
            // monitor stays open without any error.
            if (CloseMonitorCommand.CanExecute(null))
            {
                CloseMonitorCommand.Execute(null);
            }
        }
        #endregion
    }
}
