/*
 * Accepts an action to run later and returns a Task that callers can await.
 */
using System;
using System.Threading.Tasks;

namespace BelreVo.LEO.CoiHook.CydaDex
{
  public interface IAsyncExecutor
  {
    Task EnqueueAsync(Action action);
  }

}
