/*
 * Carries the status of one batch job, identified by type and id, as an MvvmLight message. The
 * private constructor means instances come only from the three factory methods. Those produce the
 * Initialized, Executing, and final Cancelled/Failed/Completed states. Fields a factory does not
 * set keep their defaults: an init message has Count 0, CountType Chart and ProgressPercentage 0.
 */
using System;
using System.ComponentModel;
using System.Windows.Documents.Serialization;
using BelreVo.Platform.Application.ICS.Batching;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.Messages
{
    /// <summary>
    /// Message containing post build status of job execution
    /// </summary>
    internal class BatchJobMessage : MessageBase
    {
        public BatchJobType JobType { get; private set; }
        public int JobId { get; private set; }
        public JobStatusType JobStatus { get; private set; }
        /// <summary>
        /// Meaning depends on CountType: pages or charts written so far, taken from the writer's
        /// progress Number.
        /// </summary>
        public int Count { get; private set; }
        public JobCountType CountType { get; private set; }
        /// <summary>
        /// Set only for Failed messages, from the exception's Message.
        /// </summary>
        public string ErrorMessage { get; private set; }
        public int ProgressPercentage { get; private set; }

        public enum JobCountType
        {
            /// <summary>
            /// First member, so it is also the default CountType for messages that carry no count.
            /// </summary>
            Chart,
            Page
        }

        public enum JobStatusType
        {
            Initialized,
            Executing,
            Completed,
            Cancelled,
            Failed
        }

        public static BatchJobMessage CreateInitMessage(BatchJobType jobType, int jobId)
        {
            return new BatchJobMessage(jobType, jobId) { JobStatus = JobStatusType.Initialized };
        }

        public static BatchJobMessage CreateProgressMessage(BatchJobType jobType, int jobId, WritingProgressChangedEventArgs evtArgs)
        {
            if (evtArgs == null)
                throw new ArgumentNullException("evtArgs");

            JobCountType countType;
            // Document-level progress counts pages and page-level progress counts charts. Example:
            // FixedPageWritingProgress with Number 3 and 40 percent gives Executing, Count 3,
            // CountType Chart, ProgressPercentage 40.
            switch (evtArgs.WritingLevel)
            {
                case WritingProgressChangeLevel.FixedDocumentWritingProgress:
                    countType = JobCountType.Page;
                    break;
                case WritingProgressChangeLevel.FixedPageWritingProgress:
                    countType = JobCountType.Chart;
                    break;
                default:
                    // Any other writing level fails rather than producing a message with an
                    // unknown count type.
                    throw new NotSupportedException(evtArgs.WritingLevel.ToString());
            }

            return new BatchJobMessage(jobType, jobId) 
            { 
                JobStatus = JobStatusType.Executing,
                Count = evtArgs.Number,
                CountType = countType,
                ProgressPercentage = evtArgs.ProgressPercentage
            };
        }

        /// <summary>
        /// Creates a new message containing detail about the status of the job
        /// </summary>
        /// <param name="jobType"></param>
        /// <param name="jobId"></param>
        /// <param name="evtArgs">Status information</param>
        /// <returns>Post build status of job execution</returns>
        public static BatchJobMessage CreateCompletedMessage(BatchJobType jobType, int jobId, AsyncCompletedEventArgs evtArgs)
        {
            if (evtArgs == null)
                throw new ArgumentNullException("evtArgs");

            var result = new BatchJobMessage(jobType, jobId);

            // Cancellation is checked first, so a cancelled job that also has an Error is reported
            // as Cancelled with no ErrorMessage.
            if (evtArgs.Cancelled)
            {
                result.JobStatus = JobStatusType.Cancelled;
            }
            else if (evtArgs.Error != null)
            {
                result.JobStatus = JobStatusType.Failed;
                result.ErrorMessage = evtArgs.Error.Message;
            }
            else
            {
                result.JobStatus = JobStatusType.Completed;
            }

            return result;
        }

        private BatchJobMessage(BatchJobType jobType, int jobId)
        {
            JobType = jobType;
            JobId = jobId;
        }
    }
}
