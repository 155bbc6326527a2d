// Stands in for Office: a custom task pane, as its VisibleStateChange event hands it on, the factory
// that Office hands an add-in that consumes task panes, and the pane the factory makes: its content is
// the program's control named by ProgId, made by CreateObject; there is no window to show it in, so the
// pane keeps its visibility, dock position and size and tells its handlers when they change.
using System;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("D726DD55-3EF6-499F-918B-32F930D38EA8"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CustomTaskPane
    {
        object ContentControl { get; }
        bool Visible { get; set; }
        int Width { get; set; }
        int Height { get; set; }
        MsoCTPDockPosition DockPosition { get; set; }
        void Delete();
        event _CustomTaskPaneEvents_VisibleStateChangeEventHandler VisibleStateChange;
        event _CustomTaskPaneEvents_DockPositionStateChangeEventHandler DockPositionStateChange;
    }

    public delegate void _CustomTaskPaneEvents_DockPositionStateChangeEventHandler([In, MarshalAs(UnmanagedType.Interface)] CustomTaskPane CustomTaskPaneInst);

    public enum MsoCTPDockPosition
    {
        msoCTPDockPositionLeft,
        msoCTPDockPositionTop,
        msoCTPDockPositionRight,
        msoCTPDockPositionBottom,
        msoCTPDockPositionFloating
    }

    [ComImport, Guid("FA1FF019-1529-463F-AC6C-8A807D947A6A"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ICTPFactory
    {
        /// <summary>A new, hidden pane holding the control of the ProgId, in the given or the active window.</summary>
        CustomTaskPane CreateCTP(string CTPAxID, string CTPTitle, [Optional] object CTPParentWindow);
    }

    [ComImport, Guid("48FD56A6-5A3B-41E1-863A-BAA5B97A1CBE"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface ICustomTaskPaneConsumer
    {
        void CTPFactoryAvailable(ICTPFactory CTPFactoryInst);
    }

    public class CTPFactoryClass : ICTPFactory
    {
        public CustomTaskPane CreateCTP(string CTPAxID, string CTPTitle, object CTPParentWindow = null)
        {
            return new CustomTaskPaneClass(Interaction.CreateObject(CTPAxID));
        }
    }

    public class CustomTaskPaneClass : CustomTaskPane
    {
        private bool _visible;
        private MsoCTPDockPosition _dockPosition = MsoCTPDockPosition.msoCTPDockPositionRight;

        public CustomTaskPaneClass(object contentControl)
        {
            ContentControl = contentControl;
        }

        public object ContentControl { get; private set; }
        public int Width { get; set; }
        public int Height { get; set; }

        public bool Visible
        {
            get { return _visible; }
            set
            {
                if (_visible == value) return;
                _visible = value;
                VisibleStateChange?.Invoke(this);
            }
        }

        public MsoCTPDockPosition DockPosition
        {
            get { return _dockPosition; }
            set
            {
                if (_dockPosition == value) return;
                _dockPosition = value;
                DockPositionStateChange?.Invoke(this);
            }
        }

        /// <summary>The pane goes, and its content with it.</summary>
        public void Delete()
        {
            (ContentControl as IDisposable)?.Dispose();
            ContentControl = null;
        }

        public event _CustomTaskPaneEvents_VisibleStateChangeEventHandler VisibleStateChange;
        public event _CustomTaskPaneEvents_DockPositionStateChangeEventHandler DockPositionStateChange;
    }
}
