/*
 * A borderless window that covers a given rectangle and closes itself as soon as its parent window
 * moves, resizes, changes state or closes. A subclass builds it with the two-argument constructor
 * and then calls InitializeUiState. That call hooks four parent events to one handler and then
 * positions the window through the overridable UiUpdateOnInitialize. OnClosed removes the same
 * four hooks. Setting CurrentInfoType replaces FillBrush with a solid brush of a fixed colour for
 * that type.
 */
using System;
using System.Windows;
using System.Windows.Media;
using System.Windows.Threading;
using SDMUtilities.Models;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class PlaceHolderFillingWindow : Window
    {
        public static readonly DependencyProperty FillBrushProperty = DependencyProperty.Register(
            "FillBrush", typeof (Brush), typeof (PlaceHolderFillingWindow), new PropertyMetadata(default(Brush)));

        public static readonly DependencyProperty CurrentInfoTypeProperty = DependencyProperty.Register(
            "CurrentInfoType", typeof (SdmInfoBarType), typeof (PlaceHolderFillingWindow), new PropertyMetadata(default(SdmInfoBarType)));

        public Brush FillBrush
        {
            get { return (Brush) GetValue(FillBrushProperty); }
            set { SetValue(FillBrushProperty, value); }
        }

        public SdmInfoBarType CurrentInfoType
        {
            get { return (SdmInfoBarType) GetValue(CurrentInfoTypeProperty); }
            set { SetValue(CurrentInfoTypeProperty, value); }
        }

        /// <summary>
        /// Read-only, so the rectangle stays fixed for the window's lifetime; UiUpdateOnInitialize
        /// is the only code here that reads it.
        /// </summary>
        protected readonly Rect FillingRect;

        /// <summary>
        /// Set only by the two-argument constructor; InitializeUiState and OnClosed both use it to
        /// add and remove the parent event handlers.
        /// </summary>
        protected readonly Window _parentWindow;

        protected override void OnPropertyChanged(DependencyPropertyChangedEventArgs e)
        {
            base.OnPropertyChanged(e);
            // Only CurrentInfoType changes are handled here. Each one builds a new brush from the
            // new value, so a FillBrush assigned directly is replaced the next time the type
            // changes.
            if (Equals(e.Property, CurrentInfoTypeProperty))
            {
                FillBrush = new SolidColorBrush(GetColorFromInfoType((SdmInfoBarType)e.NewValue));
            }
        }

        /// <summary>
        /// Maps each of the three info types to a fixed RGB colour. Any other value throws, and the
        /// throw surfaces from the property change that called this.
        /// </summary>
        private Color GetColorFromInfoType(SdmInfoBarType type)
        {
            switch (type)
            {
                case SdmInfoBarType.Info:
                    return Color.FromRgb(124, 173, 0);
                case SdmInfoBarType.Warning:
                    return Color.FromRgb(163, 142, 22);
                case SdmInfoBarType.Error:
                    return Color.FromRgb(171, 65, 65);
                default:
                    throw new ArgumentOutOfRangeException("type");
            }
        }

        public PlaceHolderFillingWindow(Rect fillingRect, Window parentWindow)
        {
            FillingRect = fillingRect;
            _parentWindow = parentWindow;
        }

        public PlaceHolderFillingWindow()
        {
        }

        /// <summary>
        /// Removes exactly the four handlers that InitializeUiState added, so the parent's event
        /// lists no longer hold a reference to this closed window.
        /// </summary>
        protected override void OnClosed(EventArgs e)
        {
            base.OnClosed(e);
            _parentWindow.LocationChanged -= ParentWindowOnStateChanged;
            _parentWindow.StateChanged -= ParentWindowOnStateChanged;
            _parentWindow.Closed -= ParentWindowOnStateChanged;
            _parentWindow.SizeChanged -= ParentWindowOnStateChanged;
        }

        /// <summary>
        /// Nothing in this class calls this method; a subclass has to call it after construction,
        /// or the window is never positioned and never follows its parent.
        /// </summary>
        protected void InitializeUiState()
        {
            WindowStyle = WindowStyle.None;
            _parentWindow.LocationChanged += ParentWindowOnStateChanged;
            _parentWindow.StateChanged += ParentWindowOnStateChanged;
            _parentWindow.Closed += ParentWindowOnStateChanged;
            _parentWindow.SizeChanged += ParentWindowOnStateChanged;
            UiUpdateOnInitialize();
        }

        /// <summary>
        /// Copies the rectangle straight into the window bounds. For example, a rect at (100, 50)
        /// with size 300 by 20 gives Left 100, Top 50, Width 300 and Height 20.
        /// </summary>
        protected virtual void UiUpdateOnInitialize()
        {
            Top = FillingRect.Top;
            Left = FillingRect.Left;
            Width = FillingRect.Width;
            Height = FillingRect.Height;
        }

        /// <summary>
        /// Any of the four parent changes closes the window instead of moving it. Close is queued
        /// on the dispatcher rather than run inline, so it runs after the parent's event has
        /// finished raising.
        /// </summary>
        protected virtual void ParentWindowOnStateChanged(object sender, EventArgs eventArgs)
        {
            Dispatcher.BeginInvoke(DispatcherPriority.Normal, (Action)(() =>
                {
                    Close();
                }));
        }
    }
}
