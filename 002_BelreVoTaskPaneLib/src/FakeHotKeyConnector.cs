/*
 * Stands in for a hotkey connector with every member a no-op: the window handle is discarded, and
 * nothing ever raises the event, which starts with an empty handler.
 */
using System;

namespace BelreVo.TaskPane.Lib
{
  using BelreVo.TaskPane.FuelService;

  public class FakeHotKeyConnector : IHotKeyConnector, IDisposable
  {
    public IntPtr FormHWnd { set { } }

    public event HotKeyConnector.HotKeyEventHandler HotKeyAction = delegate { };

    public FakeHotKeyConnector()
    {
    }

    public void Dispose()
    {
    }

    public void ShowHotKeyManager()
    {
    }

    public void AddWindowForDMHotkeys(IntPtr hWnd)
    {
    }
  }
}
