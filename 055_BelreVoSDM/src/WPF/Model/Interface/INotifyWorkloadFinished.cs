using System;

namespace BelreVo.SDM.WPF.Model.Interface
{
    /// <summary>
    /// Describes a class that notifies when its workload has finished.
    /// </summary>
    public interface INotifyWorkloadFinished
    {
        /// <summary>
        /// Raised when the workload has finished.
        /// </summary>
        event EventHandler WorkloadFinished;
    }
}
