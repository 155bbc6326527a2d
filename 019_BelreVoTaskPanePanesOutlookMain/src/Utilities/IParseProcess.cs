using System;
using System.Runtime.Versioning;
using BelreVo.TaskPane.Panes.OutlookMain.Utilities;

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    /// <summary>
    /// Internal interface to abstract away string and split coupling of process lifetime
    /// through arbitrary delegation.
    /// </summary>
    interface IParseProcess
    {
        /// <summary>
        /// Identifies the document this parse process handles.
        /// </summary>
        string DocID
        {
            get;
        }
        /// <summary>
        /// TerminationHandler fires when the process ends, while ReportHandler and
        /// StageCompleteHandler fire during its run.
        /// </summary>
        event EventHandler<ParseProcessReportArgs> ReportHandler;
        event EventHandler<ParseProcessTerminatedArgs> TerminationHandler;
        event EventHandler<ParseProcessStageCompleteArgs> StageCompleteHandler;
    }
}
