/*
 * Describes a document area by its window rectangle, owner handle and linked popout manager; Reset
 * rebinds it to a new owner handle, and implementers must be disposable.
 */
using BelreVo.Utilities.Atlas;
using System;
using System.Windows.Controls;
using WinApiRect = BelreVo.Utilities.Atlas.WinApi.RECT;

namespace BelreVo.TaskPane.Popout
{
    public interface IDocumentArea : IDisposable
    {
        FloatingControlManager PopoutWindow { get; }
        WinApiRect Rect { get; }
        IntPtr OwnerHandle { get; }

        void Reset(IntPtr ownerHandle);
       
        bool ShouldBeVisible { get; }
    }
    public delegate void WindowPositionChangedEventHandler(object sender, EventArgs e);
}
