/*
 * Pairs a running Task with an integer job id; the constructor rejects a null task, and neither
 * value can change after construction.
 */
using System;
using System.Threading.Tasks;


namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication {
	public class AsyncBatchJobInfo {
		public AsyncBatchJobInfo(Task jobTask, int jobId) {
			if(jobTask == null) {
				throw new ArgumentNullException("jobTask");
			}
			this.JobTask = jobTask;
			this.JobId = jobId;
		}
		public Task JobTask { get; private set; }

		public int JobId { get; private set; }
	}
}
