/*
 * Collects the handles of a parent window's child windows once, during construction. The callback
 * delegate is stored in a field and passed to Win.EnumChildWindows; each handle goes through
 * OnWindowEnum, which subclasses can override to filter handles or return false.
 */
using System;
using System.Collections.Generic;
using DMUtilities;

public class EnumWindows
{
    private readonly IntPtr _parentHwnd;
    private readonly Win.EnumWindowCallback _callback;

    public List<IntPtr> Items
    {
        get
        {
            return _items;
        }

    }

    private readonly List<IntPtr> _items = new List<IntPtr>();
    
    public EnumWindows(IntPtr parentHwnd)
    {
        _parentHwnd = parentHwnd;
        // Kept in a field so the delegate outlives the native enumeration that calls it.
        _callback = WindowEnum;
        GetWindows();
    }

    private void GetWindows()
    {
        var param = IntPtr.Zero;
        Win.EnumChildWindows(_parentHwnd, _callback, ref param);
    }

    private bool WindowEnum(IntPtr hWnd, ref IntPtr intPtr)
    {
        return OnWindowEnum(hWnd);
    }
    protected virtual bool OnWindowEnum(IntPtr hWnd)
    {
        Items.Add(hWnd);
        return true;
    }

    
}
