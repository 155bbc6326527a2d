/*
 * Tracks online status and queued FQL requests, sends the queued requests, raises progress events,
 * and brackets a refresh with begin and finish signals.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.Fql
{
  public interface IFqlHelper
  {
    bool GetOnline();
    bool FqlRequestsCanProceed();
    bool HasQueuedRequests();
    IEnumerable<FdsFormula> MakeQueuedRequests();

    event EventHandler<ProgressUpdateEventArgs> ProgressUpdate;

    void BeginRefresh(string signal);
    void FinishRefresh(string signal);
    void ClearRequests();
  }
}
