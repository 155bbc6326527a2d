/*
 * Makes a TextBox that, when expanded, shows a second TextBox in an adorner drawn over it, sized
 * by ExpandedWidth and ExpandedHeight, so longer text can be edited without changing the
 * surrounding layout. OnInitialized builds the overlay box through BindAllProperties, which binds
 * it to this control's properties; Text is bound two-way, so edits in either box reach the other.
 * The IsExpanded dependency property drives everything: hover through a DispatcherTimer, keyboard
 * focus, or code sets it, and its change callback calls ExpandTextBox or CollapseTextBox, which
 * raise bubbling TextBoxExpanded and TextBoxCollapsed events. The adorner joins the adorner layer
 * only on Loaded. The fields tabbingFromAdorner and closeAdorner carry focus handoffs between the
 * two boxes from one handler to the next OnGotFocus.
 */
namespace BelreVo.Platform.Presentation
{
    using System;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Controls.Primitives;
    using System.Windows.Data;
    using System.Windows.Documents;
    using System.Windows.Input;
    using System.Windows.Media;
    using System.Windows.Threading;

    /// <summary>
    /// This class extends the functionality of a normal textbox.
    /// It allows you to expand or collapse the textbox if the mouse is hovering over it or if it has focus.
    /// </summary>
    public class ExpandableTextBox : TextBox
    {
        /// <summary>
        /// Bubbling event raised by ExpandTextBox, but only when at least one expanded dimension is
        /// positive and the overlay is actually shown.
        /// </summary>
        public static readonly RoutedEvent TextBoxExpandedEvent = EventManager.RegisterRoutedEvent("TextBoxExpanded", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ExpandableTextBox));
        /// <summary>
        /// Bubbling event raised at the end of every CollapseTextBox call, whether or not the
        /// overlay had been visible.
        /// </summary>
        public static readonly RoutedEvent TextBoxCollapsedEvent = EventManager.RegisterRoutedEvent("TextBoxCollapsed", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ExpandableTextBox));
        /// <summary>
        /// Default 0; any value of 0 or less leaves the overlay at this control's own Width. If
        /// both expanded sizes are 0 or less, expanding shows nothing.
        /// </summary>
        public static readonly DependencyProperty ExpandedWidthProperty = DependencyProperty.Register("ExpandedWidth", typeof(double), typeof(ExpandableTextBox), new FrameworkPropertyMetadata(0.0d));
        public static readonly DependencyProperty ExpandedHeightProperty = DependencyProperty.Register("ExpandedHeight", typeof(double), typeof(ExpandableTextBox), new FrameworkPropertyMetadata(0.0d));
        /// <summary>
        /// The change callback runs only when the value actually changes, so setting IsExpanded to
        /// its current value neither expands nor collapses again.
        /// </summary>
        public static readonly DependencyProperty IsExpandedProperty = DependencyProperty.Register("IsExpanded", typeof(bool), typeof(ExpandableTextBox), new FrameworkPropertyMetadata(false, IsExpandedPropertyChanged));
        /// <summary>
        /// Milliseconds, as OnMouseEnter passes it to TimeSpan.FromMilliseconds; the default is the
        /// Windows Forms system double-click time.
        /// </summary>
        public static readonly DependencyProperty HoverTimeBeforeExpandProperty = DependencyProperty.Register("HoverTimeBeforeExpand", typeof(double), typeof(ExpandableTextBox), new FrameworkPropertyMetadata((double)System.Windows.Forms.SystemInformation.DoubleClickTime));
        public static readonly DependencyProperty ExpandOnHoverProperty = DependencyProperty.Register("ExpandOnHover", typeof(bool), typeof(ExpandableTextBox), new FrameworkPropertyMetadata(true));
        public static readonly DependencyProperty ExpandOnGotFocusProperty = DependencyProperty.Register("ExpandOnGotFocus", typeof(bool), typeof(ExpandableTextBox), new FrameworkPropertyMetadata(true));
        public static readonly DependencyProperty CollapseOnLostFocusProperty = DependencyProperty.Register("CollapseOnLostFocus", typeof(bool), typeof(ExpandableTextBox), new FrameworkPropertyMetadata(true));

        /// <summary>
        /// Host of the overlay box; null until OnInitialized, which IsExpandedPropertyChanged
        /// checks before doing anything.
        /// </summary>
        private ExpandableTextBoxAdorner adorner;
        /// <summary>
        /// The overlay TextBox from BindAllProperties; the same instance as adorner.AdornerTextBox.
        /// </summary>
        private TextBox inAdorner;
        /// <summary>
        /// Set when the overlay gets keyboard focus or sends focus back on Tab; the next OnGotFocus
        /// reads it so this box keeps focus instead of forwarding it to the overlay, then clears
        /// it.
        /// </summary>
        private bool tabbingFromAdorner;
        /// <summary>
        /// Set by CollapseTextBox when a Tab collapse moves focus back here; it stops the resulting
        /// OnGotFocus from expanding again at once, and OnGotFocus clears it.
        /// </summary>
        private bool closeAdorner;
        /// <summary>
        /// Created in OnInitialized; measures how long the mouse has hovered before an expansion.
        /// </summary>
        private DispatcherTimer timer;

        public ExpandableTextBox()
        {
            this.closeAdorner = false;
            this.tabbingFromAdorner = false;
        }

        public event RoutedEventHandler TextBoxExpanded
        {
            add => this.AddHandler(TextBoxExpandedEvent, value);
            remove => this.RemoveHandler(TextBoxExpandedEvent, value);
        }

        public event RoutedEventHandler TextBoxCollapsed
        {
            add => this.AddHandler(TextBoxCollapsedEvent, value);
            remove => this.RemoveHandler(TextBoxCollapsedEvent, value);
        }

        public double ExpandedWidth
        {
            get => (double)this.GetValue(ExpandedWidthProperty);
            set => this.SetValue(ExpandedWidthProperty, value);
        }

        public double ExpandedHeight
        {
            get => (double)this.GetValue(ExpandedHeightProperty);
            set => this.SetValue(ExpandedHeightProperty, value);
        }

        /// <summary>
        /// Writing this runs IsExpandedPropertyChanged, which shows or hides the overlay.
        /// </summary>
        public bool IsExpanded
        {
            get => (bool)this.GetValue(IsExpandedProperty);
            set => this.SetValue(IsExpandedProperty, value);
        }

        public double HoverTimeBeforeExpand
        {
            get => (double)this.GetValue(HoverTimeBeforeExpandProperty);
            set => this.SetValue(HoverTimeBeforeExpandProperty, value);
        }

        public bool ExpandOnHover
        {
            get => (bool)this.GetValue(ExpandOnHoverProperty);
            set => this.SetValue(ExpandOnHoverProperty, value);
        }

        public bool ExpandOnGotFocus
        {
            get => (bool)this.GetValue(ExpandOnGotFocusProperty);
            set => this.SetValue(ExpandOnGotFocusProperty, value);
        }

        public bool CollapseOnLostFocus
        {
            get => (bool)this.GetValue(CollapseOnLostFocusProperty);
            set => this.SetValue(CollapseOnLostFocusProperty, value);
        }

        /// <summary>
        /// The order matters: the overlay and adorner must exist before focus handlers are
        /// attached, and the timer before any mouse event reaches OnMouseEnter. The final
        /// IsExpanded check covers a value set before initialization, such as in markup, which the
        /// change callback skipped while the adorner was still null. Adding the adorner to a layer
        /// waits for Loaded, because an adorner layer is only found once the control is in a visual
        /// tree.
        /// </summary>
        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);
            this.inAdorner = this.BindAllProperties();
            this.adorner = new ExpandableTextBoxAdorner(this) { AdornerTextBox = this.inAdorner };
            this.Loaded += this.ExpandableTextBox_Loaded;
            this.adorner.AdornerTextBox.LostKeyboardFocus += this.AdornerTextBox_LostKeyboardFocus;
            this.adorner.AdornerTextBox.GotKeyboardFocus += this.AdornerTextBox_GotKeyboardFocus;
            this.timer = new DispatcherTimer();
            this.timer.Tick += this.timer_Tick;
            if (this.IsExpanded)
            {
                this.ExpandTextBox();
            }
        }

        /// <summary>
        /// The interval is read on each entry, so a changed HoverTimeBeforeExpand applies from the
        /// next hover; with 500, the box expands after the mouse stays 500 ms.
        /// </summary>
        protected override void OnMouseEnter(MouseEventArgs e)
        {
            base.OnMouseEnter(e);
            if (this.ExpandOnHover)
            {
                this.timer.Interval = System.TimeSpan.FromMilliseconds(this.HoverTimeBeforeExpand);
                this.timer.Start();
            }
        }

        /// <summary>
        /// Leaving before the tick cancels a pending hover expansion; it never collapses an overlay
        /// that is already open.
        /// </summary>
        protected override void OnMouseLeave(MouseEventArgs e)
        {
            base.OnMouseLeave(e);
            if (this.timer.IsEnabled)
            {
                this.timer.Stop();
            }
        }

        /// <summary>
        /// When already expanded and focus did not come from the overlay, focus is forwarded so
        /// typing lands in the overlay. Otherwise, if not expanded, no Tab collapse just happened
        /// and ExpandOnGotFocus is set, it expands, and ExpandTextBox then focuses the overlay
        /// itself. Both flags are reset afterwards, so each one affects a single GotFocus only.
        /// </summary>
        protected override void OnGotFocus(RoutedEventArgs e)
        {
            base.OnGotFocus(e);
            if (!this.tabbingFromAdorner && this.IsExpanded)
            {
                this.adorner.AdornerTextBox.Focus();
            }
            else if (!this.closeAdorner && this.ExpandOnGotFocus && !this.IsExpanded)
            {
                this.IsExpanded = true;
            }

            this.closeAdorner = false;
            this.tabbingFromAdorner = false;
        }

        /// <summary>
        /// Taking focus while a drag passes over runs OnGotFocus, which can expand the box or
        /// forward focus to the overlay, so the drop can land there.
        /// </summary>
        protected override void OnDragOver(DragEventArgs e)
        {
            base.OnDragOver(e);
            this.Focus();
        }

        /// <summary>
        /// Callback for IsExpanded; it casts the sender and returns early while the adorner is
        /// still null.
        /// </summary>
        private static void IsExpandedPropertyChanged(DependencyObject sender, DependencyPropertyChangedEventArgs args)
        {
            ExpandableTextBox expandableTextBox = sender as ExpandableTextBox;
            if (expandableTextBox.adorner == null)
            {
                // OnInitialized applies the value once the adorner exists.
                return;
            }

            if ((bool)args.NewValue)
            {
                expandableTextBox.ExpandTextBox();
            }
            else if (!(bool)args.NewValue)
            {
                expandableTextBox.CollapseTextBox();
            }
        }

        /// <summary>
        /// With CollapseOnLostFocus, losing focus collapses through the property. Otherwise the
        /// overlay stays open, and only when Tab is held, not on a mouse click elsewhere, focus
        /// returns to this box with tabbingFromAdorner set, so OnGotFocus does not send it straight
        /// back into the overlay.
        /// </summary>
        private void AdornerTextBox_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            if (this.CollapseOnLostFocus)
            {
                this.IsExpanded = false;
            }
            else
            {
                this.closeAdorner = false;
                if (Keyboard.IsKeyDown(Key.Tab))
                {
                    this.tabbingFromAdorner = true;
                    this.Focus();
                }
            }
        }

        /// <summary>
        /// Runs whenever the overlay gains focus, including the Focus call in ExpandTextBox, so the
        /// next GotFocus on this box counts as coming from the overlay.
        /// </summary>
        private void AdornerTextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            this.tabbingFromAdorner = true;
        }

        /// <summary>
        /// The overlay takes the BasedOn of this control's Style, not the Style itself; with no
        /// Style or no BasedOn it gets null and keeps the default TextBox look. When no adorner
        /// layer is found above the control, the overlay is never added and expanding shows
        /// nothing.
        /// </summary>
        private void ExpandableTextBox_Loaded(object sender, RoutedEventArgs e)
        {
            Style style = this.Style != null ? this.Style.BasedOn : null;
            this.inAdorner.Style = style;
            AdornerLayer adornerLayer = AdornerLayer.GetAdornerLayer(this);
            if (adornerLayer != null)
            {
                adornerLayer.Add(this.adorner);
            }
        }

        private void RaiseTextBoxExpandedEvent()
        {
            this.RaiseEvent(new RoutedEventArgs(TextBoxExpandedEvent));
        }

        private void RaiseTextBoxCollapsedEvent()
        {
            this.RaiseEvent(new RoutedEventArgs(TextBoxCollapsedEvent));
        }

        /// <summary>
        /// The caret position is copied back first so editing resumes at the same spot. Hidden
        /// hides the overlay but keeps its layout slot. When collapse happens while Tab is held and
        /// the overlay still has focus, focus returns here with both flags set: closeAdorner blocks
        /// a re-expand and tabbingFromAdorner blocks forwarding in OnGotFocus.
        /// </summary>
        private void CollapseTextBox()
        {
            this.CaretIndex = this.adorner.AdornerTextBox.CaretIndex;
            this.adorner.AdornerTextBox.Visibility = Visibility.Hidden;
            this.closeAdorner = false;
            if (Keyboard.IsKeyDown(Key.Tab) && this.adorner.AdornerTextBox.IsFocused)
            {
                this.closeAdorner = true;
                this.tabbingFromAdorner = true;
                this.Focus();
            }

            this.RaiseTextBoxCollapsedEvent();
        }

        /// <summary>
        /// Starts from this control's own Width and Height, then overrides each positive expanded
        /// size. Example: Width 120, Height 24, ExpandedWidth 300, ExpandedHeight 0 gives a 300 by
        /// 24 overlay. When neither size is positive, IsExpanded stays true but nothing is shown,
        /// focus stays put and no event is raised.
        /// </summary>
        private void ExpandTextBox()
        {
            this.adorner.AdornerTextBox.Height = this.Height;
            this.adorner.AdornerTextBox.Width = this.Width;
            if (this.ExpandedWidth > 0.0d || this.ExpandedHeight > 0.0d)
            {
                this.adorner.AdornerTextBox.Visibility = Visibility.Visible;
                this.adorner.AdornerTextBox.CaretIndex = this.CaretIndex;
                if (this.ExpandedWidth > 0.0d)
                {
                    this.adorner.AdornerTextBox.Width = this.ExpandedWidth;
                }

                if (this.ExpandedHeight > 0.0d)
                {
                    this.adorner.AdornerTextBox.Height = this.ExpandedHeight;
                }

                this.adorner.AdornerTextBox.Focus();
                this.RaiseTextBoxExpandedEvent();
            }
        }

        /// <summary>
        /// One-shot: stopping on the first tick gives one expansion per hover. ExpandOnHover is
        /// checked again because it may have changed during the delay.
        /// </summary>
        private void timer_Tick(object sender, EventArgs e)
        {
            this.timer.Stop();
            this.timer.IsEnabled = false;
            if (this.ExpandOnHover)
            {
                this.IsExpanded = true;
            }
        }

        /// <summary>
        /// This method has been added because the Clone method doesn't clone/copy the Binding properties stored locally.
        /// </summary>
        /// <returns>A new hidden TextBox with all source properties bound</returns>
        private TextBox BindAllProperties()
        {
            // Starts Hidden; ExpandTextBox makes it visible and CollapseTextBox hides it again.
            TextBox innerAdorner = new TextBox { ClipToBounds = false, Visibility = Visibility.Hidden };

            // Using an event handler for the TextChanged event does not always work because the Binding SourceType is a TextBox and will call the setter from the base class.
            // This means that the event handler in this class (TextChanged) will never hit because the event is never raised.
            var textBinding = new Binding { Source = this, Path = new PropertyPath("Text"), Mode = BindingMode.TwoWay };
            // The binding targets this control as Source, so text typed in the overlay is written
            // back to this.Text and the reverse; every other binding here leaves Mode at the
            // property's default.
            innerAdorner.SetBinding(TextBox.TextProperty, textBinding);

            var acceptsReturnBinding = new Binding { Source = this, Path = new PropertyPath("AcceptsReturn") };
            innerAdorner.SetBinding(TextBoxBase.AcceptsReturnProperty, acceptsReturnBinding);

            var allowDropBinding = new Binding { Source = this, Path = new PropertyPath("AllowDrop") };
            innerAdorner.SetBinding(TextBox.AllowDropProperty, allowDropBinding);

            var autoWordSelectionBinding = new Binding { Source = this, Path = new PropertyPath("AutoWordSelection") };
            innerAdorner.SetBinding(TextBoxBase.AutoWordSelectionProperty, autoWordSelectionBinding);

            var backgroundBinding = new Binding { Source = this, Path = new PropertyPath("Background") };
            innerAdorner.SetBinding(TextBox.BackgroundProperty, backgroundBinding);

            var bindingGroupBinding = new Binding { Source = this, Path = new PropertyPath("BindingGroup") };
            innerAdorner.SetBinding(TextBox.BindingGroupProperty, bindingGroupBinding);

            var bitmapEffectBinding = new Binding { Source = this, Path = new PropertyPath("BitmapEffect") };
            innerAdorner.SetBinding(TextBox.BitmapEffectProperty, bitmapEffectBinding);

            var bitmapEffectInputBinding = new Binding { Source = this, Path = new PropertyPath("BitmapEffectInput") };
            innerAdorner.SetBinding(TextBox.BitmapEffectInputProperty, bitmapEffectInputBinding);

            var borderBrushBinding = new Binding { Source = this, Path = new PropertyPath("BorderBrush") };
            innerAdorner.SetBinding(TextBox.BorderBrushProperty, borderBrushBinding);

            var borderThicknessBinding = new Binding { Source = this, Path = new PropertyPath("BorderThickness") };
            innerAdorner.SetBinding(TextBox.BorderThicknessProperty, borderThicknessBinding);

            var characterCasingBinding = new Binding { Source = this, Path = new PropertyPath("CharacterCasing") };
            innerAdorner.SetBinding(TextBox.CharacterCasingProperty, characterCasingBinding);

            var clipBinding = new Binding { Source = this, Path = new PropertyPath("Clip") };
            innerAdorner.SetBinding(TextBox.ClipProperty, clipBinding);

            var clipToBoundsBinding = new Binding { Source = this, Path = new PropertyPath("ClipToBounds") };
            innerAdorner.SetBinding(TextBox.ClipToBoundsProperty, clipToBoundsBinding);

            var contextMenuBinding = new Binding { Source = this, Path = new PropertyPath("ContextMenu") };
            innerAdorner.SetBinding(TextBox.ContextMenuProperty, contextMenuBinding);

            var cursorBinding = new Binding { Source = this, Path = new PropertyPath("Cursor") };
            innerAdorner.SetBinding(TextBox.CursorProperty, cursorBinding);

            // The overlay sits in the adorner layer, not under this control, so the DataContext is
            // bound here rather than left to normal inheritance.
            var dataContextBinding = new Binding { Source = this, Path = new PropertyPath("DataContext") };
            innerAdorner.SetBinding(TextBox.DataContextProperty, dataContextBinding);

            var effectBinding = new Binding { Source = this, Path = new PropertyPath("Effect") };
            innerAdorner.SetBinding(TextBox.EffectProperty, effectBinding);

            var flowDirectionBinding = new Binding { Source = this, Path = new PropertyPath("FlowDirection") };
            innerAdorner.SetBinding(TextBox.FlowDirectionProperty, flowDirectionBinding);

            var focusVisualStyleBinding = new Binding { Source = this, Path = new PropertyPath("FocusVisualStyle") };
            innerAdorner.SetBinding(TextBox.FocusVisualStyleProperty, focusVisualStyleBinding);

            var fontFamilyBinding = new Binding { Source = this, Path = new PropertyPath("FontFamily") };
            innerAdorner.SetBinding(TextBox.FontFamilyProperty, fontFamilyBinding);

            var fontSizeBinding = new Binding { Source = this, Path = new PropertyPath("FontSize") };
            innerAdorner.SetBinding(TextBox.FontSizeProperty, fontSizeBinding);

            var fontStretchBinding = new Binding { Source = this, Path = new PropertyPath("FontStretch") };
            innerAdorner.SetBinding(TextBox.FontStretchProperty, fontStretchBinding);

            var fontStyleBinding = new Binding { Source = this, Path = new PropertyPath("FontStyle") };
            innerAdorner.SetBinding(TextBox.FontStyleProperty, fontStyleBinding);

            var fontWeightBinding = new Binding { Source = this, Path = new PropertyPath("FontWeight") };
            innerAdorner.SetBinding(TextBox.FontWeightProperty, fontWeightBinding);

            var forceCursorBinding = new Binding { Source = this, Path = new PropertyPath("ForceCursor") };
            innerAdorner.SetBinding(TextBox.ForceCursorProperty, forceCursorBinding);

            var foregroundBinding = new Binding { Source = this, Path = new PropertyPath("Foreground") };
            innerAdorner.SetBinding(TextBox.ForegroundProperty, foregroundBinding);

            // Height is bound but Width is not; ExpandTextBox assigns both directly on every
            // expansion.
            var heightBinding = new Binding { Source = this, Path = new PropertyPath("Height") };
            innerAdorner.SetBinding(TextBox.HeightProperty, heightBinding);

            var horizontalContentAlignmentBinding = new Binding { Source = this, Path = new PropertyPath("HorizontalContentAlignment") };
            innerAdorner.SetBinding(TextBox.HorizontalContentAlignmentProperty, horizontalContentAlignmentBinding);

            var horizontalScrollBarVisibilityBinding = new Binding { Source = this, Path = new PropertyPath("HorizontalScrollBarVisibility") };
            innerAdorner.SetBinding(TextBoxBase.HorizontalScrollBarVisibilityProperty, horizontalScrollBarVisibilityBinding);

            var inputScopeBinding = new Binding { Source = this, Path = new PropertyPath("InputScope") };
            innerAdorner.SetBinding(TextBox.InputScopeProperty, inputScopeBinding);

            var isHitTestVisibleBinding = new Binding { Source = this, Path = new PropertyPath("IsHitTestVisible") };
            innerAdorner.SetBinding(TextBox.IsHitTestVisibleProperty, isHitTestVisibleBinding);

            // Read-only and length limits are carried over, so the overlay cannot accept input
            // that this box would refuse.
            var isReadOnlyBinding = new Binding { Source = this, Path = new PropertyPath("IsReadOnly") };
            innerAdorner.SetBinding(TextBoxBase.IsReadOnlyProperty, isReadOnlyBinding);

            var isUndoEnabledBinding = new Binding { Source = this, Path = new PropertyPath("IsUndoEnabled") };
            innerAdorner.SetBinding(TextBoxBase.IsUndoEnabledProperty, isUndoEnabledBinding);

            var languageBinding = new Binding { Source = this, Path = new PropertyPath("Language") };
            innerAdorner.SetBinding(TextBox.LanguageProperty, languageBinding);

            var layoutTransformBinding = new Binding { Source = this, Path = new PropertyPath("LayoutTransform") };
            innerAdorner.SetBinding(TextBox.LayoutTransformProperty, layoutTransformBinding);

            var maxHeightBinding = new Binding { Source = this, Path = new PropertyPath("MaxHeight") };
            innerAdorner.SetBinding(TextBox.MaxHeightProperty, maxHeightBinding);

            var maxLengthBinding = new Binding { Source = this, Path = new PropertyPath("MaxLength") };
            innerAdorner.SetBinding(TextBox.MaxLengthProperty, maxLengthBinding);

            var maxLinesBinding = new Binding { Source = this, Path = new PropertyPath("MaxLines") };
            innerAdorner.SetBinding(TextBox.MaxLinesProperty, maxLinesBinding);

            var minHeightBinding = new Binding { Source = this, Path = new PropertyPath("MinHeight") };
            innerAdorner.SetBinding(TextBox.MinHeightProperty, minHeightBinding);

            var minLinesBinding = new Binding { Source = this, Path = new PropertyPath("MinLines") };
            innerAdorner.SetBinding(TextBox.MinLinesProperty, minLinesBinding);

            var opacityBinding = new Binding { Source = this, Path = new PropertyPath("Opacity") };
            innerAdorner.SetBinding(TextBox.OpacityProperty, opacityBinding);

            var opacityMaskBinding = new Binding { Source = this, Path = new PropertyPath("OpacityMask") };
            innerAdorner.SetBinding(TextBox.OpacityMaskProperty, opacityMaskBinding);

            var paddingBinding = new Binding { Source = this, Path = new PropertyPath("Padding") };
            innerAdorner.SetBinding(TextBox.PaddingProperty, paddingBinding);

            var snapsToDevicePixelsBinding = new Binding { Source = this, Path = new PropertyPath("SnapsToDevicePixels") };
            innerAdorner.SetBinding(TextBox.SnapsToDevicePixelsProperty, snapsToDevicePixelsBinding);

            var textAlignmentBinding = new Binding { Source = this, Path = new PropertyPath("TextAlignment") };
            innerAdorner.SetBinding(TextBox.TextAlignmentProperty, textAlignmentBinding);

            var textDecorationsBinding = new Binding { Source = this, Path = new PropertyPath("TextDecorations") };
            innerAdorner.SetBinding(TextBox.TextDecorationsProperty, textDecorationsBinding);

            var textWrappingBinding = new Binding { Source = this, Path = new PropertyPath("TextWrapping") };
            innerAdorner.SetBinding(TextBox.TextWrappingProperty, textWrappingBinding);

            var verticalContentAlignmentBinding = new Binding { Source = this, Path = new PropertyPath("VerticalContentAlignment") };
            innerAdorner.SetBinding(TextBox.VerticalContentAlignmentProperty, verticalContentAlignmentBinding);

            var verticalScrollBarVisibilityBinding = new Binding { Source = this, Path = new PropertyPath("VerticalScrollBarVisibility") };
            innerAdorner.SetBinding(TextBoxBase.VerticalScrollBarVisibilityProperty, verticalScrollBarVisibilityBinding);

            // OnInitialized hands the result to the adorner, whose AdornerTextBox setter adds it
            // as the adorner's only visual child.
            return innerAdorner;
        }
    }
}
