/*
 * Static helpers that connect WPF, Windows Forms and raw window handles: sort indicators on grid
 * view headers, list and tree lookups, window ownership and handle retrieval, searches up and down
 * window trees, coordinate conversion, and invocation wrappers that log instead of throwing.
 * Native work goes through the Win wrapper, and the tree searches recurse one level per call,
 * returning IntPtr.Zero, null or false when nothing matches. Many methods catch exceptions and log
 * them through Logger so the caller gets a neutral result; GetClassName instead logs and rethrows,
 * and GetParentWindowWithClassName catches that.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Forms;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using EvtaTra;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
using DMUtilities;
using BelreVo.Utilities.Atlas;
using Application = System.Windows.Application;
using Logger = EvtaTra.Utilities.Logger;
using Binding = System.Windows.Data.Binding;
using Clipboard = System.Windows.Clipboard;
using ComboBox = System.Windows.Forms.ComboBox;
using Control = System.Windows.Forms.Control;
using ListBox = System.Windows.Forms.ListBox;
using ListView = System.Windows.Forms.ListView;
using ListViewItem = System.Windows.Forms.ListViewItem;
using TreeView = System.Windows.Controls.TreeView;
using UserControl = System.Windows.Controls.UserControl;

static public class UIExtensions
{
    /// <summary>
    /// Class-name strings in the form that GetParentWindowWithClassName and RecursiveFindWindow
    /// accept.
    /// </summary>
    public const string PowerPointWindowClassName = "PPTFrameClass";
    public const string WordApplicationClassName = "OpusApp";
    public const string ExcelApplicationClassName = "XLMAIN";
    public const string ExcelWorkbooksClassName = "XLDESK";
    public const string ExcelWorkbookClassName = "EXCEL7";
    /// <summary>
    /// Tolerance used by IsPointZero for the double-based WPF point.
    /// </summary>
    public static readonly double Epsilon = 0.000001;

    public static void ShowThreadInfo()
    {

    }

    /// <summary>
    /// The caller argument is ignored; it only lets this be called as an extension on any object. A
    /// null window is a no-op.
    /// </summary>
    public static void Unload(this object caller, Window windowToUnload)
    {
        windowToUnload?.Close();
    }

    public static void Unload(this object caller, Form windowToUnload)
    {
        windowToUnload?.Close();
    }

    public static void UpdateSortingDirectionIndicator(this GridViewColumnHeader header, string ascendingIndicatorName, string descendingIndicatorName,
        ListSortDirection currentDirection)
    {
        if (header == null) return;
        // The direction picks which name to show and which to hide: Descending shows
        // descendingIndicatorName and hides ascendingIndicatorName.
        var showingIndicatorName = currentDirection == ListSortDirection.Ascending ? ascendingIndicatorName : descendingIndicatorName;
        var hiddenIndicatorName = currentDirection == ListSortDirection.Ascending ? descendingIndicatorName : ascendingIndicatorName;
        var showingIndicator = header.TryFindVisualChildByName<UIElement>(showingIndicatorName);
        // An indicator that is not found is skipped; Hidden keeps its layout space, unlike
        // Collapsed.
        var hiddenIndicator = header.TryFindVisualChildByName<UIElement>(hiddenIndicatorName);
        if (showingIndicator != null)
        {
            showingIndicator.Visibility = Visibility.Visible;
        }
        if (hiddenIndicator != null)
        {
            hiddenIndicator.Visibility = Visibility.Hidden;
        }
    }

    public static void HideSortingDirectionIndicator(this GridViewColumnHeader header, string ascendingIndicatorName, string descendingIndicatorName)
    {
        // Hides both indicators, for example on a column that is not the current sort key.
        if (header == null) return;
        var ascending = header.TryFindVisualChildByName<UIElement>(ascendingIndicatorName);
        var descending = header.TryFindVisualChildByName<UIElement>(descendingIndicatorName);
        if (ascending != null)
        {
            ascending.Visibility = Visibility.Hidden;
        }
        if (descending != null)
        {
            descending.Visibility = Visibility.Hidden;
        }
    }

    public static string GetHeadersMemberBinding(this GridViewColumnHeader header)
    {
        // A null header or a header without a column yields an empty string rather than throwing.
        if (header == null || header.Column == null) return "";
        return header.Column.GetHeadersMemberBinding();
    }

    public static string GetHeadersMemberBinding(this GridViewColumn column)
    {
        // Only a Binding yields its Path.Path; a null or other BindingBase gives an empty string.
        // The column itself must not be null.
        return column.DisplayMemberBinding is Binding ? (column.DisplayMemberBinding as Binding).Path.Path : "";
    }

    public delegate IntPtr GetHandleDelegate();

    /// <summary>
    /// The index must be in range for Items, and the item must be non-null for ToString.
    /// </summary>
    public static string GetItemString(ListBox listBox, Int32 index)
    {
        return listBox.Items[index].ToString(); 
    }

    public static string GetItemString(System.Windows.Controls.ListBox listBox, Int32 index)
    {
        return listBox.Items[index].ToString();
    }

    public static string GetItemString(ComboBox comboBox, Int32 index)
    {
        return comboBox.Items[index].ToString();
    }

    public static string GetItemString(System.Windows.Controls.ComboBox comboBox, Int32 index)
    {
        return comboBox.Items[index].ToString();
    }

    public static void SetVisible(this StackPanel target, bool value)
    {
        // False collapses the panel so it gives up its layout space.
        target.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
    }

    public static bool IsFromChildOf<T>(this RoutedEventArgs args, T parent) where T : DependencyObject
    {
        // False when the args, the source or the parent is null, or when the source is not a
        // DependencyObject.
        if (args == null || args.OriginalSource == null || (!(args.OriginalSource is DependencyObject)) || parent == null)
            return false;
        else
        {
            return (args.OriginalSource as DependencyObject).IsOrIsChildOf(parent);
        }
    }

    /// <summary>
    /// Compares by reference, then climbs through TLVisualTreeHelper.GetParentObject one level per
    /// recursive call until it reaches the parent or a null parent.
    /// </summary>
    public static bool IsOrIsChildOf<T>(this DependencyObject child, T parent) where T : DependencyObject
    {
        if (child == parent)
            return true;
        else
        {
            if (TLVisualTreeHelper.GetParentObject(child) == null)
                return false;
            else
            {
                return TLVisualTreeHelper.GetParentObject(child).IsOrIsChildOf(parent);
            }
        }
    }

    public static IntPtr ThreadSafeGetHandle(this Form target)
    {
        // A Form's Handle must be read on the thread that owns it; Invoke marshals the read
        // synchronously and returns it boxed, hence the cast.
        if (target.InvokeRequired)
        {
            GetHandleDelegate getHandle = delegate
            {
                return (target).Handle;
            };
            return (IntPtr)target.Invoke(getHandle);
        }
        else
        {
            return (target).Handle;
        }
    }

    public static void AdjustColumnWidthToContentAndTitle(this ListView target)
    {

        // The header-size pass runs last, so its sizing decides each column's final width.
        target.AutoResizeColumns(ColumnHeaderAutoResizeStyle.ColumnContent);
        target.AutoResizeColumns(ColumnHeaderAutoResizeStyle.HeaderSize);
    }

    public static Int32 GetColumnIndexFromText(this ListView target, string columnText)
    {
        // Exact, case-sensitive match on the header text; the first match wins and -1 means none.
        for (var i = 0; i < target.Columns.Count; i++)
        {
            if (columnText == target.Columns[i].Text)
                return i;
        }
        return -1;
    }

    public static void SetSelectedIndex(this ListView target, int index)
    {
        // Clearing first leaves only the given index selected.
        target.SelectedIndices.Clear();
        target.SelectedIndices.Add(index);
    }

    public static int GetFirstSelectedIndex(this ListView target)
    {
        // -1 when nothing is selected; otherwise the first entry of SelectedIndices.
        return target.SelectedIndices.Count == 0 ? -1 : target.SelectedIndices[0];
    }

    /// <summary>
    /// Each row becomes one item: element 0 is the item text and the rest are subitems, so {"a", 1,
    /// 2} gives item "a" with subitems "1" and "2". Empty rows are skipped and every cell must be
    /// non-null. The default columnToAdjust of -1 leaves widths alone.
    /// </summary>
    public static void SetDataWith2DArray(this ListView target, object[][] source, Int32 columnToAdjust = -1)
    {
        target.Items.Clear();
        foreach (var rowData in source)
        {
            if (rowData.Length == 0)
                continue;
            var item = new ListViewItem { Text = rowData[0].ToString() };
            for (var i = 1; i < rowData.Length; i++)
            {
                item.SubItems.Add(rowData[i].ToString());
            }
            target.Items.Add(item);
        }

        if (columnToAdjust < 0 || columnToAdjust >= target.Columns.Count) return;
        // A Width of -1 makes the ListView size the column to its longest item.
        target.Columns[columnToAdjust].Width = -1;
    }

    public static bool IsIndexSelected(this ListView target, int index)
    {
        return target.SelectedIndices.Contains(index);
    }

    // Gets the window rectangle of the handle as a WPF Rect
    public static Rect TryGetWindowRect(this IntPtr handle, object hostApp)
    {
        // GetWindowRect gives screen edges, which are turned into position and size: Left 10,
        // Right 110 gives a width of 100. The HandleRef keeps hostApp alive during the call, and a
        // failed call returns Rect.Empty.
        Win.RECT rect;
        if (!Win.GetWindowRect(new HandleRef(hostApp, handle), out rect))
        {
            return Rect.Empty;
        }
        return new Rect(rect.Left, rect.Top, rect.Right - rect.Left, rect.Bottom - rect.Top);
    }

    public static void SetWindowParent(HandleRef hWnd, IntPtr dwNewLong)
    {
        // Writes the GWL_HWNDPARENT slot directly, which for a top-level window changes its owner
        // rather than its parent.
        Win.SetWindowLongPtr(hWnd.Handle, Win.GWL_HWNDPARENT, dwNewLong);
    }

    /// <summary>
    /// Sets WPF Window as owner for the Form
    /// 
    /// This function properly sets owner, and therefore great for regular pop-up from the Ralromex menu
    /// </summary>
    /// <param name="form"></param>
    /// <param name="owner"></param>
    [Obsolete("", false)]
    public static void SetOwner(this Form form, Window owner)
    {
        // WindowInteropHelper.Handle is IntPtr.Zero until the WPF window has a handle, and reading
        // form.Handle creates the Form's handle if it does not exist yet.
        WindowInteropHelper owner1 = new WindowInteropHelper(owner);
        SetWindowParent(new HandleRef(form, form.Handle), owner1.Handle);
    }

    /// <summary>
    /// Sets a winform as an owner for the Form
    /// 
    /// This function is perfect for the Form to be owned and controlled by another form. E.g. - Loading Forms in Screen Cast
    /// </summary>
    /// <param name="form"></param>
    /// <param name="ownerHandle"></param>
    [Obsolete("", false)]
    public static void SetOwner(this Form form, IntPtr ownerHandle)
    {
        SetWindowParent(new HandleRef(form, form.Handle), ownerHandle);
    }

    [Obsolete("This function is obsolete. It mistakenly sets the child owned by desktop", false)]
    public static void SetOwner(this Window child, Form parent)
    {
        WindowInteropHelper child1 = new WindowInteropHelper(child);
        // Owner takes a native handle; the Form's handle is read on the calling thread.
        child1.Owner = parent.Handle;
    }

    /// <summary>
    /// Well this might be the most confusing function. It looks wrong, 
    /// But It actually works perfectly for setting up the owner for the WPF window.
    /// 
    /// aassuming you have main winform, when you call the following:
    /// mainForm.SetOwner(childForm);
    /// mainForm actually owns the childForm.
    /// 
    /// But childForm.SetOwner(mainMindow), it actually properly sets the owner for childForm.
    /// 
    /// For Hooking WPF window to Biz parent window, use this!
    /// </summary>
    /// <param name="child"></param>
    /// <param name="parent"></param>
    [Obsolete("", false)]
    public static void SetOwner(this Window child, IntPtr parent)
    {
        WindowInteropHelper child1 = new WindowInteropHelper(child);
        // Because Owner takes a raw handle, any native window can own the WPF window this way.
        child1.Owner = parent;
    }

    public static IntPtr GetOwnerHandle(this Window window)
    {
        WindowInteropHelper child1 = new WindowInteropHelper(window);
        return child1.Owner;
    }

    public static void SetDefaultBelreVoIcon(this Form target)
    {
        try
        {
            // A missing or unreadable icon file is logged and the form keeps its current icon.
            target.Icon = new Icon(DMConstants.BelreVoIconFilePath());
        }
        catch (Exception e)
        {
            Logger.LogError("Failed to set icon to the form", e);
        }
    }
    public static void SetDefaultBelreVoIcon(this Window target)
    {
        try
        {
            // RelativeOrAbsolute lets the constant be either a relative or an absolute path.
            var bitmapFrame = BitmapFrame.Create(new Uri(DMConstants.BelreVoIconFilePath(), UriKind.RelativeOrAbsolute));
            target.Icon = bitmapFrame;
        }
        catch (Exception e)
        {
            Logger.LogError("Failed to set icon to the form", e);
        }

    }

 
    public static bool IsParentOf(this IntPtr parent, IntPtr child)
    {
        // Walks the child's parent chain one level per call and stops once a handle is zero.
        // Example: child C under X under P; GetParent(C) is X, not P, so it recurses with X, and
        // GetParent(X) is P, giving true.
        if (parent.Equals(IntPtr.Zero) || child.Equals(IntPtr.Zero))
            return false;
        else
        {
            return parent.Equals(Win.GetParent(child)) || IsParentOf(parent, Win.GetParent(child));
            

        }

    }

    public static IntPtr GetParentWindowWithClassName(this IntPtr child, string className)
    {
        try
        {
            if (string.IsNullOrEmpty(className) || child.Equals(IntPtr.Zero))
                return IntPtr.Zero;

            // The starting window is checked first, then each ancestor, by exact case-sensitive
            // comparison. A throw from GetClassName is caught below and reported as IntPtr.Zero.
            return GetClassName(child).Equals(className) ? child : GetParentWindowWithClassName(Win.GetParent(child), className);
        }
        catch (Exception e)
        {

            Logger.LogError($"Failed to obtain parent window handle from handle {child} with class name: {className}", e);
            return IntPtr.Zero;
        }
    }

    public static string GetClassName(IntPtr hWnd)
    {
        try
        {
            // The buffer holds 256 characters; a return of zero means nothing was copied, which
            // yields an empty string.
            var lpClassName = new StringBuilder(256);
            var classArr = Win.GetClassName(hWnd, lpClassName, 256);
            return classArr > 0 ? lpClassName.ToString() : ""; 
        }
        catch (Exception e)
        {
            Logger.LogError(e);
            // Rethrows after logging, so callers must handle the failure themselves.
            throw;
        }
    }

    public static void EnableWindow(IntPtr target)
    {
        try
        {
            // Only exceptions are logged; the value returned by Win.EnableWindow is ignored.
            Win.EnableWindow(target, true);
        }
        catch (Exception e)
        {

            Logger.LogError("Failed to enable window with handle: " + target.ToString(), e);
        }
    }

    public static void DisableWindow(IntPtr target)
    {
        try
        {
            Win.EnableWindow(target, false);
        }
        catch (Exception e)
        {

            Logger.LogError("Failed to disable window with handle: " + target.ToString(), e);
        }
    }

    public static string SafeToString(this object o)
    {
        return o == null ? "" : o.ToString();
    }

    public static void SafeShowMessageBox(string message, string title, Form parent = null)
    {
        // Without a parent the box has no owner. With one, a hidden parent that is not disposed is
        // shown and activated first so the box has a visible owner; a failure there is logged and
        // the box is still shown.
        if (parent == null)
        {
            System.Windows.Forms.MessageBox.Show(message, title);
            return;
        }

        try
        {
            if (!parent.Visible && !parent.IsDisposed)
            {
                parent.Show();
                parent.Activate();
            }
        }
        catch (Exception e)
        {

            Logger.LogError("Failed to activate target parent before shoing the message box.", e);
        }

        System.Windows.Forms.MessageBox.Show(parent, message, title);
    }

    public static IntPtr GetHandle(this Window window)
    {
        var handle = IntPtr.Zero;
        // Runs synchronously on the window's dispatcher thread. EnsureHandle creates the native
        // window even if it was never shown, and the captured local carries the result back after
        // Invoke returns.
        window.Dispatcher.Invoke(DispatcherPriority.Normal,
            new Action(
                        () =>
                        {
                            var helper = new WindowInteropHelper(window);
                            helper.EnsureHandle();
                            handle = helper.Handle;
                        }));

        return handle;
    }

    public static bool IsBoxVisible(this System.Windows.Rect rect)
    {

        try
        {
            // Rounds the WPF rect to an integer rectangle for the screen-bounds check; any
            // exception is logged at debug level and counts as not visible.
            return
                WinApi.IsRectangleWithinScreenBounds(new System.Drawing.Rectangle(rect.Left.ToInt(), rect.Top.ToInt(), rect.Width.ToInt(),
                    rect.Height.ToInt()));
        }
        catch(Exception e)
        {
            Logger.LogDebug($"Failed to check IsBoxVisible, returning false", e);
            return false;
        }
    }

    /// <summary>
    /// Lets a raw handle be passed wherever Windows Forms expects an IWin32Window, for example as a
    /// dialog owner.
    /// </summary>
    public class WindowWrapper : System.Windows.Forms.IWin32Window
    {
       private readonly IntPtr _hwnd;

        public WindowWrapper(IntPtr handle)
        {
            _hwnd = handle;
        }

        public IntPtr Handle => _hwnd;

    }

    /// <summary>
    /// Builds the window on a new STA thread that runs its own dispatcher loop, while the caller
    /// blocks until the window exists. The returned window belongs to that thread, so the caller
    /// must go through result.Dispatcher to use it.
    /// </summary>
    public static T SpawnWindowFromBackgroundThread<T>(Func<T> windowGenerator, bool shouldShow = true) where T : Window
    {
        T result = null;

        // create a reset event to force the calling thread to wait for the creation of the Window
        var resetEvent = new System.Threading.AutoResetEvent(false);

        // create background thread
        var thread = new System.Threading.Thread(() =>
        {
            // create window using reference parameter
            result = windowGenerator.Invoke();

            // signal the calling thread to continue
            resetEvent.Set();

            // Show runs after the signal, so the caller may receive the window before it is
            // visible.
            if (shouldShow)
                result.Show();

            // create dispatcher to keep UI message loop open
            System.Windows.Threading.Dispatcher.Run();

        });

        // WPF windows require a single-threaded apartment thread.
        thread.SetApartmentState(System.Threading.ApartmentState.STA);

        // make sure we don't keep the app alive
        thread.IsBackground = true;

        thread.Start();

        // wait for the window to be created
        resetEvent.WaitOne();

        return result;
    }

    public static Rect GetAbsoluteRect(this FrameworkElement target)
    {
        // PointToScreen returns device pixels, which are converted to device-independent units;
        // ActualWidth and ActualHeight are already in those units. At 150% scaling, a screen point
        // of (300, 150) becomes (200, 100). The element must be connected to a PresentationSource.
        System.Windows.Point location = target.PointToScreen(new System.Windows.Point(0, 0));
        location = RealPixelsToWpf(target, location);
        return new Rect(location.X, location.Y, target.ActualWidth, target.ActualHeight);

    }

    public static System.Windows.Point RealPixelsToWpf(Visual w, System.Windows.Point p)
    {
        var source = PresentationSource.FromVisual(w);
        // The point is returned unchanged when the visual has no source or composition target.
        return source?.CompositionTarget != null ? source.CompositionTarget.TransformFromDevice.Transform(p) : p;
    }

    public static bool IsPointZero(this System.Drawing.Point p)
    {
        return p.X == 0 && p.Y == 0;
    }

    public static bool IsPointZero(this System.Windows.Point p)
    {
        // Both coordinates must be within Epsilon (0.000001) of zero.
        return Math.Abs(p.X - 0) < Epsilon && Math.Abs(p.Y - 0) < Epsilon;
    }

    public static bool IsDifferenceWithinTolerance(this System.Windows.Point p1, System.Windows.Point p2, double tolerance = 3.0)
    {
        var dy = Math.Abs(p1.X-p2.X);
        var dx = Math.Abs(p1.Y-p2.Y);

        // Within tolerance only when both axis distances are strictly below it: with the default
        // of 3, (0,0) and (2,2.9) pass, but (0,0) and (3,0) do not.
        return !(dy >= tolerance) && !(dx >= tolerance);
    }

    public static bool IsDifferenceWithinTolerance(this System.Drawing.Point p1, System.Drawing.Point p2, double tolerance = 3.0)
    {
        // The differences are integers compared with a double, so the default of 3 allows
        // differences of at most 2 on each axis.
        var dy = Math.Abs(p1.X - p2.X);
        var dx = Math.Abs(p1.Y - p2.Y);

        return !(dy >= tolerance) && !(dx >= tolerance);
    }

    public static System.Windows.Point ToWpfPoint(this System.Drawing.Point source)
    {
        return new System.Windows.Point(source.X, source.Y);
    }

    /// <summary>
    /// https://stackoverflow.com/questions/2486557/with-wpf-listview-how-to-find-if-a-tree-node-contains-an-item
    /// </summary>
    /// <param name="treeView"></param>
    /// <param name="item"></param>
    /// <returns></returns>
    public static TreeViewItem ContainerFromItem(this TreeView treeView, object item)
    {
        // Checks the top-level containers first, then searches depth-first through nested
        // generators. Only containers that have already been generated can be found;
        // ContainerFromItem returns null for items inside collapsed or virtualized branches.
        var containerThatMightContainItem
            = (TreeViewItem) treeView.ItemContainerGenerator.ContainerFromItem(item);

        if (containerThatMightContainItem != null)
            return containerThatMightContainItem;

        return
            ContainerFromItem(treeView.ItemContainerGenerator, treeView.Items, item);
    }

    private static TreeViewItem ContainerFromItem(
        ItemContainerGenerator parentItemContainerGenerator,
        ItemCollection itemCollection, object item)
    {
        // A child whose container is not generated is skipped along with its whole subtree;
        // otherwise its own generator is tried before recursing into its items.
        foreach (object curChildItem in itemCollection)
        {
            var parentContainer =
                (TreeViewItem) parentItemContainerGenerator.ContainerFromItem(curChildItem);

            if (parentContainer != null)
            {
                TreeViewItem containerThatMightContainItem
                    = (TreeViewItem) parentContainer.ItemContainerGenerator.ContainerFromItem(item);

                if (containerThatMightContainItem != null)
                    return containerThatMightContainItem;

                TreeViewItem recursionResult =
                    ContainerFromItem(parentContainer.ItemContainerGenerator,
                                      parentContainer.Items, item);

                if (recursionResult != null)
                    return recursionResult;
            }
        }

        return null;
    }

    public static object ItemFromContainer(this TreeView treeView, TreeViewItem container)
    {
        var containerThatMightContainItem
            = treeView.ItemContainerGenerator.ItemFromContainer(container);

        // ItemFromContainer returns DependencyProperty.UnsetValue for a container the generator
        // does not own, so both null and UnsetValue mean the search must continue deeper.
        return containerThatMightContainItem != null && containerThatMightContainItem != DependencyProperty.UnsetValue
            ? containerThatMightContainItem
            : ItemFromContainer(treeView.ItemContainerGenerator, treeView.Items, container);
    }

    private static object ItemFromContainer(
         ItemContainerGenerator parentItemContainerGenerator,
         ItemCollection itemCollection, TreeViewItem container)
    {
        foreach (object curChildItem in itemCollection)
        {
            var parentContainer =
                (TreeViewItem)parentItemContainerGenerator.ContainerFromItem(curChildItem);

            if (parentContainer == null)
                continue;

            var containerThatMightContainItem
                = parentContainer.ItemContainerGenerator.ItemFromContainer(container);

            if (containerThatMightContainItem != null && containerThatMightContainItem != DependencyProperty.UnsetValue)
                return containerThatMightContainItem;

            // The `is object` pattern passes only a non-null result; null lets the loop try the
            // next sibling.
            if (ItemFromContainer(parentContainer.ItemContainerGenerator,
                                  parentContainer.Items, container) is object recursionResult)
                return recursionResult;
        }

        return null;
    }
    /// <summary>
    /// Gets absolute mouse position in desktop coordinates
    /// </summary>
    /// <returns></returns>
    public static System.Windows.Point GetAbsoluteMousePosition()
    {
        // This is a DLL dependency free way of getting mouse
        // position. Since System.Windows.Mouse.GlobalMousePosition would need a dependency on WindowsBase
        var p = System.Windows.Forms.Control.MousePosition;
        // Control.MousePosition is in screen pixels, and no DPI conversion is applied.
        return new System.Windows.Point(p.X, p.Y);
    }

    public static IntPtr RecursiveFindWindow(IntPtr parentHandle, string className, string title)
    {
        try
        {
            if (parentHandle == IntPtr.Zero)
                return IntPtr.Zero;

            // A direct child match is tried first; otherwise each enumerated child window is
            // searched recursively.
            var child = Win.FindWindowEx(parentHandle, IntPtr.Zero, className, title);

            if (child != IntPtr.Zero)
                return child;

            var childs = new EnumWindows(parentHandle);

            if (childs.Items.Count == 0)
                return IntPtr.Zero;

            // ReSharper disable once LoopCanBeConvertedToQuery
            foreach (var winChild in childs.Items)
            {

                // Skips the parent if the enumeration returns it, which prevents recursing on the
                // same handle.
                if (winChild.Equals(parentHandle))
                    continue;

                var result = RecursiveFindWindow(winChild, className, title);

                if (result != IntPtr.Zero)
                    return result;
            }

            return IntPtr.Zero;

        }
        catch (Exception e)
        {
            Logger.LogError(e);
            return IntPtr.Zero;
        }
    
    }

    public static IEnumerable<Control> GetAllControlsOfAType(Control container, Type type)
    {
        var output = new List<Control>();
        // Descendants are added before the child itself, so the output is in post-order. GetType()
        // equality excludes subclasses of the requested type.
        foreach (Control childControl in container.Controls)
        {
            output.AddRange(GetAllControlsOfAType(childControl, type));
            if (childControl.GetType() == type) output.Add(childControl);
        }
        return output;
    }

    public static void SafeBeginInvoke(this Form caller, Action action)
    {
        try
        {
            // The action is wrapped in SafeInvoke so a throw inside the queued call is logged on
            // the UI thread; BeginInvoke itself throws when the form has no handle, and that is
            // caught below.
            caller.BeginInvoke((Action)(() => { SafeInvoke(action); }));
        }
        catch (Exception e)
        {
            Logger.LogError("Failed to call BeginInvoke on caller Form", e);
        }
    }

    public static void SafeBeginInvoke(Action action, DispatcherPriority priority = DispatcherPriority.Normal)
    {
        try
        {
            // CurrentDispatcher belongs to the calling thread, and one is created if that thread
            // has none; the action runs only if that thread processes its dispatcher queue.
            Dispatcher.CurrentDispatcher.BeginInvoke((Action)(() => { SafeInvoke(action); }), priority);
        }
        catch (Exception e)
        {
            Logger.LogError("Failed to call BeginInvoke on caller Form", e);
        }
    }

    public static void SafeInvoke(Action action)
    {
        try
        {
            action.Invoke();
        }
        catch (Exception e)
        {
            Logger.LogError("Failed to safe invoke action", e);
        }
    }

    /// <summary>
    /// Check whether user has enabled silent mode using registry
    /// 
    /// Note that we deliberately are not caching the result for two reason
    /// 
    /// 1. It is not super time consuming nor frequent task.
    /// 2. It could enable users to change the settings in registry during Front Running. 
    /// </summary>
    public static bool IsGlobalMsgBoxSilentModeOn
    {
        get
        {
            try
            {
                // Either the current-user or the local-machine value turns silent mode on; the
                // current-user read comes first and short-circuits.
                return DMUtilities.SafeCallHelper.GetBooleanRegValue("HKEY_CURRENT_USER\\SOFTWARE\\BelreVo\\RalroMex\\Common", "EnableSilentMode") ||
                    DMUtilities.SafeCallHelper.GetBooleanRegValue("HKEY_LOCAL_MACHINE\\SOFTWARE\\BelreVo\\RalroMex\\Common", "EnableSilentMode");
            }
            catch (Exception e)
            {
                Logger.LogError(e);
                return false;
            }
        }
    }

    /// <summary>
    /// Public static and reassignable. The work is queued to the thread pool, so the caller returns
    /// at once.
    /// </summary>
    public static Action<IntPtr> GetFocusBackIfSameProcessWindowActivatedAction = hWnd =>
    {
        System.Threading.ThreadPool.QueueUserWorkItem(delegate
        {
            try
            {
                // Insisting to get the active window handle. This might take a moment
                var foregroundWindowHandle = Win.GetForegroundWindow();
                // Polls every 20 ms with no limit until some window is in the foreground.
                while (foregroundWindowHandle == IntPtr.Zero)
                {
                    System.Threading.Thread.Sleep(20);
                    foregroundWindowHandle = Win.GetForegroundWindow();
                }

                Logger.LogInfo(string.Format("foregroundWindowHandle HWND: {0}", foregroundWindowHandle.ToInt32().ToHexString()));
            

                var foreGroundProcId = Win.GetWindowThreadProcessId(foregroundWindowHandle);
                var formProcId = Win.GetWindowThreadProcessId(hWnd);

                Logger.LogInfo(String.Format("Form process id: {0} Foreground process id: {1}", formProcId,
                                       foreGroundProcId));
                // Takes the foreground back for hWnd only when Win.GetWindowThreadProcessId
                // returns the same value for both windows.
                if (foreGroundProcId == formProcId)
                    Win.SetForegroundWindow(hWnd);
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to grab focus back", e);
            }
        });
    };
}
