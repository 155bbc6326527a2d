using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using BelreVo.Interop.WelleDorUnicode;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.WelleDor
{
    [Browsable(false), EditorBrowsable(EditorBrowsableState.Never)]
    public partial class WelleDorBase : ContentControl, BelreVo.Interop.WelleDorUnicode.WelleDor, _DWelleDor, _DWelleDorEvents_Event, IDisposable
    {
        /// <summary>
        /// Null until a derived constructor calls InitializeChart, and in design mode or after
        /// Dispose; every forwarding member checks it and returns 0, null or an empty string
        /// instead.
        /// </summary>
        private BelreVo.Interop.WelleDorUnicode.WelleDor _chart;
        /// <summary>
        /// Set together with _chart in InitializeChart and disposed with it in Dispose(true); only
        /// disposed when _chart is non-null.
        /// </summary>
        private WeakWelleDorEvent _weakEventHandler;
        

        /// <summary>
        /// Class for dealing with weak events for handling ChartEvents coming from the underlying chart object
        /// </summary>
        private partial class WeakWelleDorEvent : IDisposable
        {
            /// <summary>
            /// Weak so that the chart engine's subscription does not keep the WPF control alive;
            /// once the control is collected, incoming events are dropped.
            /// </summary>
            private WeakReference _chartCtrl;

            /// <summary>
            /// Handler for the engine's ChartEvent. It resolves the control through the weak
            /// reference and re-raises the notification as the bubbling ChartEventEvent routed
            /// event, with the control as source.
            /// </summary>
            private void chart_ChartEvent(string EventName, int x, int y, object Data)
            {
                // Target is null after the control has been collected, and the event is then
                // ignored.
                var chartCtrl = _chartCtrl.Target as WelleDorBase;
                if (chartCtrl != null)
                    chartCtrl.RaiseEvent(new WelleDorEventArgs(chartCtrl, ChartEventEvent, EventName, x, y, Data));
            }

            /// <summary>
            /// The returned object must be kept by the control and disposed when the chart is
            /// released, as Dispose(true) does through _weakEventHandler.
            /// </summary>
            public static WeakWelleDorEvent AddHandler(WelleDorBase chartCtrl)
            {
                //Since the CLR doesn't support weak Events, as a workaround we always create an 
                //intermediate event handler that we call which – in turn – raises our routed event.
                return new WeakWelleDorEvent(chartCtrl);
            }
        }

        /// <summary>
        /// Initializes this instance of the WelleDor control. Should be called by derived classes in the constructor.
        /// </summary>
        /// <param name="chart">The chart.</param>
        protected void InitializeChart(BelreVo.Interop.WelleDorUnicode.WelleDor chart)
        {
            // The chart must be assigned before the handler is created and before InitializeHost
            // runs, because both read _chart.
            _chart = chart;
            _weakEventHandler = WeakWelleDorEvent.AddHandler(this);
        }

        /// <summary>
        /// Generate an About Window display, which graphically displays information about the WelleDor control
        /// </summary>
        public void AboutBox()
        {
            if (_chart != null)
            {
                _chart.AboutBox();
            }
        }
        

        /// <summary>
        ///  Adds new object to the chart using the specified parameters
        /// </summary>
        /// <param name="Name">Name of new object to add</param>
        /// <param name="ObType">WelleDor object type</param>
        /// <param name="Flags">Determines the behavior of AddObject</param>
        /// <param name="Label">Text string used to display the chart object </param>
        /// <param name="Data">Some chart types use this parameter to for their internal data structures </param>
        /// <returns>TRUE if the function is successful</returns>
        public bool AddObject(string Name, ObjectType ObType, AddFlags Flags, string Label, object Data)
        {
            // Routes through the explicit interface implementation so the null check lives in one
            // place; the engine's sbyte result is nonzero on success, and 0 when no chart exists.
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).AddObject(Name, ObType, Flags, Label, Data) != 0;
        }

        /// <summary>
        /// Explicit _DWelleDor implementation. Any nonzero value counts as TRUE for the public bool
        /// wrapper.
        /// </summary>
        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.AddObject(string Name, ObjectType ObType, AddFlags Flags, string Label, object Data)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).AddObject(Name, ObType, Flags, Label, Data);
            return 0;
        }

        /// <summary>
        /// Clear all objects from the Chart display
        /// </summary>
        public void ClearAll()
        {
            if (_chart != null)
            {
                ((BelreVo.Interop.WelleDorUnicode._DWelleDor)_chart).ClearAll();
            }
        }

        /// <summary>
        /// Clear one or more objects from the chart
        /// </summary>
        /// <param name="Name">Comma-delimited list of object names to clear</param>
        /// <param name="Flags">Determines the behavior of ClearObject</param>
        /// <returns>TRUE if function is successful</returns>
        public bool ClearObject(string Name, ClearFlags Flags)
        { 
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).ClearObject(Name, Flags) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.ClearObject(string Name, ClearFlags Flags)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).ClearObject(Name, Flags);
            return 0;
        }

        /// <summary>
        /// Delete one or more objects from the chart
        /// </summary>
        /// <param name="Name">Comma-delimited list of object names to delete</param>
        /// <param name="Flags">Determines the behavior of DeleteObject</param>
        /// <returns>TRUE if the function is successful</returns>
        public bool DeleteObject(string Name, DeleteFlags Flags)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).DeleteObject(Name, Flags) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.DeleteObject(string Name, DeleteFlags Flags)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).DeleteObject(Name, Flags);
            return 0;
        }
        
        /// <summary>
        /// Standard method to retrieve data/settings from any WelleDor object
        /// </summary>
        /// <param name="Object">Comma-delimited list of object(s) to retrieve attribute from</param>
        /// <param name="Flags">Duplicated object flags</param>
        /// <param name="Attribute">One or more attribute names separated by commas </param>
        /// <returns>Object containing the requested values of named attributes</returns>
        public object GetAttribute(string Object, GetFlags Flags, string Attribute)
        {
            if (_chart != null)
            {
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).GetAttribute(Object, Flags, Attribute);
            }
            return null;
        }

        /// <summary>
        /// Standard method to retrieve the sub attribute data/settings from any WelleDor object
        /// </summary>
        /// <param name="Object">Comma-delimited list of object(s) to retrieve attribute from</param>
        /// <param name="Flags">Duplicated object flags</param>
        /// <param name="Index">A sub object index (for example, the qualifier index) depending on the object</param>
        /// <param name="Attribute">One or more attribute names separated by commas </param>
        /// <returns>Object containing the requested values of named attributes</returns>
        [Obsolete]
        public object GetSubAttribute(string Object, GetFlags Flags, int Index, string Attribute)
        {
            if (_chart != null)
            {
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).GetSubAttribute(Object, Flags, Index, Attribute);
            }
            return null;
        }

        /// <summary>
        /// Perform one of a list of generalized actions on an object(s)
        /// </summary>
        /// <param name="Object">Comma-delimited list of objects or an empty string </param>
        /// <param name="Flags">Affects how the action is performed </param>
        /// <param name="Action">An Action string from the ChartObject.doc file </param>
        /// <param name="Args">Object containing arguments specific to the Action to be performed </param>
        /// <returns>Object containing various return data depending on the action, string, bool, object, etc.</returns>
        public object ObjectAction(string Object, ActionFlags Flags, string Action, object Args)
        {
            if (_chart != null)
            {
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).ObjectAction(Object, Flags, Action, Args);
            }
            return null;
        }

        /// <summary>
        /// Redraw the chart in order to update it's display, this does not refresh the data 
        /// </summary>
        public void Refresh()
        {
            if (_chart != null)
            {
                // Synchronous mode redraws through the engine directly. Otherwise the host bitmap
                // is invalidated and the repaint happens on the next render pass.
                if (this._bSync)
                {
                    _chart.Refresh();
                }
                else if (_host != null)
                {
                    // Invalidate must run on the dispatcher thread, so a call from another thread
                    // is queued with BeginInvoke and Refresh returns before the redraw.
                    if (this.Dispatcher.Thread == System.Threading.Thread.CurrentThread)
                        _host.Invalidate();
                    else
                        this.Dispatcher.BeginInvoke(new System.Action(_host.Invalidate));
                }
            }
        }

        /// <summary>
        /// Standard method to change data or settings within any WelleDor object 
        /// </summary>
        /// <param name="Object">Comma-delimited list of object(s) to set the attribute for </param>
        /// <param name="Flags">Affects the behavior of SetAttribute</param>
        /// <param name="Attribute">Attribute(s) to set </param>
        /// <param name="Value">Object containing the value assigned to the attribute.</param>
        /// <returns>TRUE if the function is successful</returns>
        public bool SetAttribute(string Object, SetFlags Flags, string Attribute, object Value)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).SetAttribute(Object, Flags, Attribute, Value) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.SetAttribute(string Object, SetFlags Flags, string Attribute, object Value)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).SetAttribute(Object, Flags, Attribute, Value);
            return 0;
        }

        /// <summary>
        /// Sets the specified child object of the object specified by the Parent.
        /// </summary>
        /// <param name="Parent">Object name of the object we want to be the parent</param>
        /// <param name="Child">Object name or object representing the child to be added.</param>
        /// <param name="Flags">Affects the behavior of SetChild.</param>
        /// <returns>TRUE if the function is successful</returns>
        public bool SetChild(string Parent, object Child, ChildFlags Flags)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).SetChild(Parent, Child, Flags) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.SetChild(string Parent, object Child, ChildFlags Flags)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).SetChild(Parent, Child, Flags);
            return 0;
        }

        /// <summary>
        /// Obsolete instead use SetChild.
        /// </summary>
        /// <param name="Parent">Object name of the object we want to be the parent</param>
        /// <param name="Name">Name of the child object to be added.</param>
        /// <param name="Child">Object representing the child to be added.</param>
        /// <param name="Flags">Affects the behavior of SetChild.</param>
        /// <returns>TRUE if the function is successful</returns>
        [Obsolete("Use SetChild instead")]
        public bool SetNamedChild(string Parent, string Name, object Child, ChildFlags Flags)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).SetNamedChild(Parent, Name, Child, Flags) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.SetNamedChild(string Parent, string Name, object Child, ChildFlags Flags)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).SetNamedChild(Parent, Name, Child, Flags);
            return 0;
        }

        /// <summary>
        /// Change the sub attributes of the given object
        /// </summary>
        /// <param name="Object">Name of the object we wish to change the specified attribute for</param>
        /// <param name="Flags">Affects the behavior of SetAttribute </param>
        /// <param name="Index">Index of the sub object that we wish to modify.</param>
        /// <param name="Attribute">Attribute name to set</param>
        /// <param name="Value">Object containing the value assigned to the attribute</param>
        /// <returns>TRUE if the function is successful</returns>
        [Obsolete]
        public bool SetSubAttribute(string Object, SetFlags Flags, int Index, string Attribute, object Value)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).SetSubAttribute(Object, Flags, Index, Attribute, Value) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.SetSubAttribute(string Object, SetFlags Flags, int Index, string Attribute, object Value)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).SetSubAttribute(Object, Flags, Index, Attribute, Value);
            return 0;
        }

        /// <summary>
        ///  Obsolete instead use ObjectAction "SetXMLString" 
        /// </summary>
        [Obsolete("Use the WelleDor ObjectAction \"SetXMLString\" instead.")]
        public string Source
        {
            get
            {
                if (_chart != null)
                    return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).Source;
                return string.Empty;
            }
            set
            {
                if (_chart != null)
                    ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).Source = value;
            }
        }

        /// <summary>
        /// Remove a child from the chart  
        /// </summary>
        /// <param name="Parent">Name of the object we wish to have the child removed from.</param>
        /// <param name="Child">Object name or Object of the child object to remove.</param>
        /// <param name="Flags">Affects the behavior of UnsetChild</param>
        /// <returns>TRUE if the method is succesful</returns>
        public bool UnsetChild(string Parent, object Child, ChildFlags Flags)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).UnsetChild(Parent, Child, Flags) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.UnsetChild(string Parent, object Child, ChildFlags Flags)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).UnsetChild(Parent, Child, Flags);
            return 0;
        }
        
        /// <summary>
        /// Obsolete instead use UnsetChild 
        /// </summary>
        /// <param name="Parent">Name of the object we wish to have the child removed from.</param>
        /// <param name="Name">Name of the child object to remove.</param>
        /// <param name="Child">Object of the child object to remove.</param>
        /// <param name="Flags">Affects the behavior of UnsetChild</param>
        /// <returns>TRUE if the method is succesful</returns>
        [Obsolete("Use UnsetChild instead")]
        public bool UnsetNamedChild(string Parent, string Name, object Child, ChildFlags Flags)
        {
            return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) this).UnsetNamedChild(Parent, Name, Child, Flags) != 0;
        }

        sbyte BelreVo.Interop.WelleDorUnicode._DWelleDor.UnsetNamedChild(string Parent, string Name, object Child, ChildFlags Flags)
        {
            if (_chart != null)
                return ((BelreVo.Interop.WelleDorUnicode._DWelleDor) _chart).UnsetNamedChild(Parent, Name, Child, Flags);
            return 0;
        }

        /// <summary>
        /// Subscribers here receive the routed event raised by WeakWelleDorEvent, not the COM
        /// event; it bubbles, so ancestors can also handle it.
        /// </summary>
        public event System.EventHandler<WelleDorEventArgs> ChartEvent
        {
            add
            {
                this.AddHandler(ChartEventEvent, value);
            }
            remove
            {
                this.RemoveHandler(ChartEventEvent, value);
            }
        }

        /// <summary>
        /// Explicit COM-interface event that attaches directly to the engine, so such handlers are
        /// held strongly by the chart. While no chart exists, add and remove do nothing.
        /// </summary>
        event _DWelleDorEvents_ChartEventEventHandler _DWelleDorEvents_Event.ChartEvent
        {
            add
            {
                if (_chart != null)
                    ((_DWelleDorEvents_Event) _chart).ChartEvent += value;
            }
            remove
            {
                if (_chart != null)
                    ((_DWelleDorEvents_Event) _chart).ChartEvent -= value;
            }
        }

        /// <summary>
        /// These legacy engine events are not forwarded; subscribing or unsubscribing throws
        /// NotSupportedException.
        /// </summary>
        [Obsolete]
        event _DWelleDorEvents_ClickEventHandler _DWelleDorEvents_Event.Click
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }

        [Obsolete]
        event _DWelleDorEvents_DblClickEventHandler _DWelleDorEvents_Event.DblClick
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }

        [Obsolete]
        event _DWelleDorEvents_KeyDownEventHandler _DWelleDorEvents_Event.KeyDown
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }

        [Obsolete]
        event _DWelleDorEvents_KeyPressEventHandler _DWelleDorEvents_Event.KeyPress
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }

        [Obsolete]
        event _DWelleDorEvents_KeyUpEventHandler _DWelleDorEvents_Event.KeyUp
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }

        [Obsolete]
        event _DWelleDorEvents_MouseDownEventHandler _DWelleDorEvents_Event.MouseDown
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }

        [Obsolete]
        event _DWelleDorEvents_MouseUpEventHandler _DWelleDorEvents_Event.MouseUp
        {
            add { throw new System.NotSupportedException(); }
            remove { throw new System.NotSupportedException(); }
        }


        public static readonly RoutedEvent ChartEventEvent = EventManager.RegisterRoutedEvent(
                    "ChartEvent", RoutingStrategy.Bubble, typeof(EventHandler<WelleDorEventArgs>), typeof(WelleDorBase));

        /// <summary>
        /// Canvas used to render textboxes
        /// </summary>
        internal Canvas TextBoxContainer { get { return _txtBoxCanvas; } }

        /// <summary>
        /// Obsolete.  Non specified valued indicate false.  If false the chart RefreshChart method is called asynchronously.  If set to true the WelleDor RefreshChart method is called synchronously.  Depending on the length of the Chart recalculation the windows will either block or not (and queue refresh call) until the calculation is complete to be re-display.
        /// </summary>
        public bool IsRefreshSynchronous
        {
            // Backed by the dependency property; its change callback mirrors the value into
            // _bSync, which Refresh reads.
            get { return (bool)GetValue(IsRefreshSynchronousProperty); }
            set { SetValue(IsRefreshSynchronousProperty, value); }
        }

        /// <summary>
        /// When set passes the value of the string in order to set the Chart's XML Source for the WelleDor object.
        /// </summary>
        public string ChartXml
        {
            get { return (string)GetValue(ChartXmlProperty); }
            set { SetValue(ChartXmlProperty, value); }
        }
        /// <summary>
        /// Obsolete.  Non specified valued indicate false.  If false the chart RefreshChart method is called asynchronously.  If set to true the WelleDor RefreshChart method is called synchronously.  Depending on the length of the Chart recalculation the windows will either block or not (and queue refresh call) until the calculation is complete to be re-display.
        /// </summary>
        public static readonly DependencyProperty IsRefreshSynchronousProperty = DependencyProperty.Register("IsRefreshSynchronous", typeof(bool), typeof(WelleDorBase),
            new PropertyMetadata(false, (s, e) => (s as WelleDorBase)._bSync = (bool)e.NewValue));

        /// <summary>
        /// When set passes the value of the string in order to set the Chart's XML Source for the WelleDor object.
        /// </summary>
        public static readonly DependencyProperty ChartXmlProperty = DependencyProperty.Register("ChartXml", typeof(string), typeof(WelleDorBase),
            new FrameworkPropertyMetadata(string.Empty, FrameworkPropertyMetadataOptions.AffectsRender, (s, e) =>
            {
                // Loading replaces the whole chart: existing objects are cleared first, the new
                // value is passed to the engine's "ReadXMLFile" action, and the chart is redrawn.
                // Nothing happens while no chart exists.
                var c = s as WelleDorBase;
                if (c._chart != null)
                {
                    c._chart.ClearAll();
                    // The empty object name and zero flags address the chart itself rather than a
                    // named object.
                    c._chart.ObjectAction(string.Empty, 0, "ReadXMLFile", e.NewValue);
                    c._chart.Refresh();
                }
            }));

        /// <summary>
        /// Shared all-zero Thickness instance.
        /// </summary>
        static readonly Thickness _zeroThickness = new Thickness(0);

        /// <summary>
        /// Applies defaults to every instance: the control is focusable but not a tab stop, shows
        /// no focus rectangle, and snaps and rounds layout to device pixels so the bitmap is not
        /// blurred.
        /// </summary>
        static WelleDorBase()
        {
            Control.IsTabStopProperty.OverrideMetadata(typeof(WelleDorBase), new FrameworkPropertyMetadata(false));
            FocusableProperty.OverrideMetadata(typeof(WelleDorBase), new FrameworkPropertyMetadata(true));
            SnapsToDevicePixelsProperty.OverrideMetadata(typeof(WelleDorBase), new FrameworkPropertyMetadata(true));
            FocusVisualStyleProperty.OverrideMetadata(typeof(WelleDorBase), new FrameworkPropertyMetadata(null));
            UseLayoutRoundingProperty.OverrideMetadata(typeof(WelleDorBase), new FrameworkPropertyMetadata(true));
        } 

        private WindowlessHost _host;
        /// <summary>
        /// Prepares for painting the WelleDor into the WPF Canvas
        /// </summary>
        protected void InitializeHost()
        {
            // Outside the designer the chart is drawn into a bitmap that the host exposes as
            // ImageSource. In the designer, only a static placeholder image is shown.
            if (!DesignerProperties.GetIsInDesignMode(this))
            {
                // An engine that implements IWindowlessControl draws itself; otherwise the host
                // renders through the "RenderToHBitmap" action, and with no chart the draw
                // callback does nothing.
                var windowlessChart = _chart as IWindowlessControl;
                if (windowlessChart != null)
                    _host = new WindowlessHost(this, windowlessChart);
                else if (_chart != null)
                    _host = new WindowlessHost(this, (hBitmap, width, height) =>
                        {
                            // The handle is narrowed to int and passed with the width and height
                            // in an int array, e.g. {handle, 800, 600} for an 800x600 render size.
                            _chart.ObjectAction(string.Empty, 0, "RenderToHBitmap", new int[] { hBitmap.DangerousGetHandle().ToInt32(), width, height });
                        });
                else
                    _host = new WindowlessHost(this, (hBitmap, width, height) => { });

                System.Windows.Media.ImageBrush brush = new System.Windows.Media.ImageBrush() { AlignmentX = AlignmentX.Left, AlignmentY = AlignmentY.Top, Stretch = Stretch.Fill };
                // The brush follows the host's ImageSource, so each new bitmap appears without
                // rebuilding the visual tree.
                System.Windows.Data.BindingOperations.SetBinding(brush, System.Windows.Media.ImageBrush.ImageSourceProperty, new System.Windows.Data.Binding("ImageSource") { Source = _host });
                RenderOptions.SetCachingHint(brush, CachingHint.Unspecified);
                // NearestNeighbor with Stretch.Fill keeps pixel-aligned chart lines sharp instead
                // of smoothing them when the size differs slightly.
                RenderOptions.SetBitmapScalingMode(brush, BitmapScalingMode.NearestNeighbor);

                // Overlay canvas for text boxes, exposed through TextBoxContainer; clipping keeps
                // them inside the chart area.
                _txtBoxCanvas = new Canvas() { ClipToBounds = true };
                _border = new Border() { Child = _txtBoxCanvas, Background = brush, SnapsToDevicePixels = true, UseLayoutRounding = true };
                RenderOptions.SetBitmapScalingMode(_border, BitmapScalingMode.NearestNeighbor);
                RenderOptions.SetCachingHint(_border, CachingHint.Cache);
                Content = _border;
                this.ContextMenu = new ContextMenu();
            }
            else
            {
                // Only derived classes marked with WelleDorDesignImage have a placeholder; the
                // base class itself throws in the designer.
                var imageAtt = this.GetType().GetCustomAttributes(typeof(WelleDorDesignImageAttribute), false).FirstOrDefault() as WelleDorDesignImageAttribute;
                if (imageAtt != null)
                {
                    // The placeholder image is fixed at 169x41, centred on a white background with
                    // a black border.
                    Content = new Border() { Child = new Image() { Source = new BitmapImage(imageAtt.ImagePath), HorizontalAlignment = HorizontalAlignment.Center, VerticalAlignment = VerticalAlignment.Center, Stretch = Stretch.Fill, SnapsToDevicePixels = true, Width = 169, Height = 41, Visibility = Visibility.Visible }, Background = Brushes.White, BorderThickness = new Thickness(1), BorderBrush = Brushes.Black, HorizontalAlignment = HorizontalAlignment.Stretch, VerticalAlignment = VerticalAlignment.Stretch };
                }
                else
                {
                    throw new System.InvalidOperationException("Can not instatiate WelleDorBase class directly. Please use WelleDorUnicode or WelleDorMultibyte");
                }
            }
        }

        public WelleDorBase()
        {
            InitializeComponent();
        }

        private Border _border;
        /// <summary>
        /// Canvas used to draw WelleDorBase-derived class
        /// </summary>
        private Canvas _txtBoxCanvas;


        /// <summary>
        /// The host draws the chart bitmap at the current RenderSize before the base content is
        /// rendered.
        /// </summary>
        protected override void OnRender(System.Windows.Media.DrawingContext drawingContext)
        {
            if (_host != null)
            {
                _host.Render(this.RenderSize);
            }
         
            base.OnRender(drawingContext);
        }

        /// <summary>
        /// The host is informed of reparenting, since windowless hosting depends on the visual
        /// parent.
        /// </summary>
        protected override void OnVisualParentChanged(DependencyObject oldParent)
        {
            base.OnVisualParentChanged(oldParent);
            if (_host != null)
            {
                _host.OnVisualParentChanged(oldParent);
            }
        }

        private bool _bSync;

        /// <summary>
        /// The finalizer path only releases the COM object; managed members such as the host are
        /// not touched there.
        /// </summary>
        ~WelleDorBase()
        {
            Dispose(false);
        }

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

        private bool _hasDisposed = false;

        /// <summary>
        /// Release resources held
        /// </summary>
        /// <param name="disposing"></param>
        protected void Dispose(bool disposing)
        {
            // Runs once. The host is disposed first, then the event bridge, and then the COM
            // reference is released, so no draw or event reaches a released chart.
            if (disposing && !this._hasDisposed)
            {
                if (_host != null)
                {
                    _host.Dispose();
                    _host = null;
                }

                // dispose of the unmanaged
                if (_chart != null)
                {
                    _weakEventHandler.Dispose();
                    // ReleaseComObject drops the runtime callable wrapper's reference; the field
                    // is then nulled so that all forwarding members turn into no-ops.
                    Marshal.ReleaseComObject((_DWelleDor)_chart);
                    _chart = null;
                }

                _hasDisposed = true;
            }
            else
            {
                // This branch also runs for a repeated Dispose(true), but its condition limits it
                // to the finalizer case.
                if (!disposing && !this._hasDisposed && _chart != null)
                {
                    Marshal.ReleaseComObject((_DWelleDor)_chart);
                    _chart = null;
                }
            }
        }    
    }
}
