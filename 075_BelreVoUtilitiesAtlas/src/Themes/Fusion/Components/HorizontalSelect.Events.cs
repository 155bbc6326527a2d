/*
 * Turns input, lifecycle and dependency-property changes into calls on the selection and layout
 * helpers of HorizontalSelect. Keyboard focus and the arrow keys move only _focusedIndex and the
 * focus highlight. Enter, Space and radio-button clicks commit a choice through SetSelection. The
 * _isUpdatingSelection flag makes the Checked and SelectedItem callbacks that fire during a commit
 * return early. Loaded and Unloaded attach and detach the SizeChanged and collection-change
 * handlers, and ItemsSource changes move the collection subscription to the new source. Each
 * handler wraps its work in try/catch and logs the failure through Log.Error instead of throwing.
 */
namespace BelreVo.Utilities.Atlas.Themes.Fusion.Components;

using System;
using System.Collections;
using System.Collections.Specialized;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

public partial class HorizontalSelect
{
    /// <summary>
    /// Preview runs before the child radio buttons see the press, so any mouse interaction hides
    /// the keyboard focus ring first.
    /// </summary>
    protected override void OnPreviewMouseDown(MouseButtonEventArgs e)
    {
        try
        {
            base.OnPreviewMouseDown(e);

            // User interaction - turn off keyboard navigation highlight
            this._isKeyboardNavigating = false;
            this.UpdateFocusHighlight();
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
    {
        try
        {
            base.OnGotKeyboardFocus(e);
            // Reacts only when focus lands on the control itself and no mouse button is down, so
            // click-induced focus does not show the keyboard highlight.
            if (e.OriginalSource == this && Mouse.LeftButton != MouseButtonState.Pressed && Mouse.RightButton != MouseButtonState.Pressed)
            {
                this._isKeyboardNavigating = true;
                // The focus starts on the selection, else on the first item, else at -1. For
                // example, with 3 items and none selected it starts at 0.
                this._focusedIndex = this._selectedIndex >= 0 ? this._selectedIndex
                           : this._items != null && this._items.Count > 0 ? 0
                           : -1;
                this.UpdateFocusHighlight();
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    protected override void OnLostKeyboardFocus(KeyboardFocusChangedEventArgs e)
    {
        try
        {
            base.OnLostKeyboardFocus(e);
            if (e.OriginalSource == this)
            {
                this._isKeyboardNavigating = false;
                this.UpdateFocusHighlight();
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    protected override void OnKeyDown(KeyEventArgs e)
    {
        try
        {
            base.OnKeyDown(e);
            // With no items the key is not consumed and bubbles on.
            if (this._items == null || this._items.Count == 0)
            {
                return;
            }

            if (e.Key == Key.Left || e.Key == Key.Up)
            {
                this._isKeyboardNavigating = true;
                // An unfocused Left/Up starts from the selection (or 0) and then steps back,
                // clamped at 0 with no wrap. For example, with selection 2 and focus -1, the focus
                // goes to 2 and then to 1.
                if (this._focusedIndex < 0)
                {
                    this._focusedIndex = this._selectedIndex >= 0 ? this._selectedIndex : 0;
                }
                if (this._focusedIndex > 0)
                {
                    this._focusedIndex--;
                }
                this.UpdateFocusHighlight();
                e.Handled = true;
            }
            else if (e.Key == Key.Right || e.Key == Key.Down)
            {
                this._isKeyboardNavigating = true;
                if (this._focusedIndex < 0)
                {
                    // When nothing is selected the start is -1, so the increment below lands on
                    // item 0. Right/Down is clamped at Count - 1.
                    this._focusedIndex = this._selectedIndex >= 0 ? this._selectedIndex : -1;
                }
                if (this._focusedIndex < this._items.Count - 1)
                {
                    this._focusedIndex++;
                }
                this.UpdateFocusHighlight();
                e.Handled = true;
            }
            else if (e.Key == Key.Return || e.Key == Key.Space)
            {
                // Commits only a real change. The flag is set before the call so that Checked and
                // SelectedItem callbacks raised inside it return early.
                if (this._focusedIndex >= 0 && this._focusedIndex != this._selectedIndex)
                {
                    this._isUpdatingSelection = true;
                    try
                    {
                        this.SetSelection(this._focusedIndex, updateBinding: true, updateUI: true, animate: true);
                    }
                    finally
                    {
                        this._isUpdatingSelection = false;
                    }
                }
                // The key is consumed even when the selection does not change.
                e.Handled = true;
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private void HorizontalSelect_Loaded(object? sender, RoutedEventArgs e)
    {
        try
        {
            // Removing before adding keeps one subscription when Loaded fires again after a
            // reload.
            this.SegmentedControl.SizeChanged -= this.SegmentedControl_SizeChanged;
            this.SegmentedControl.SizeChanged += this.SegmentedControl_SizeChanged;

            // OnItemsSourceChanged also subscribes, and the -= first prevents a second handler on
            // the same collection.
            if (this.ItemsSource is INotifyCollectionChanged ncc)
            {
                ncc.CollectionChanged -= this.OnItemsCollectionChanged;
                ncc.CollectionChanged += this.OnItemsCollectionChanged;
            }

            // Corner radius and slider position need measured sizes, so both are recomputed once
            // the control is in the visual tree.
            this.ApplyDensitySettings();
            this.RequestSliderLayoutUpdate();
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    /// <summary>
    /// Detaches so the source collection's event no longer references this control. Loaded re-adds
    /// both handlers.
    /// </summary>
    private void HorizontalSelect_Unloaded(object? sender, RoutedEventArgs e)
    {
        try
        {
            if (this.SegmentedControl != null)
            {
                this.SegmentedControl.SizeChanged -= this.SegmentedControl_SizeChanged;
            }
            if (this.ItemsSource is INotifyCollectionChanged ncc)
            {
                ncc.CollectionChanged -= this.OnItemsCollectionChanged;
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private void SegmentedControl_SizeChanged(object? sender, SizeChangedEventArgs e)
    {
        try
        {
            // Corner radius depends on the actual height of the slider or track, so it is
            // recomputed on each resize.
            this.ApplyDensitySettings();
            // Force slider layout update even if not pending - this handles cases where
            // the panel is resized after the HorizontalSelect has already loaded.
            this.UpdateSliderLayout();
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private void OnItemsCollectionChanged(object? sender, NotifyCollectionChangedEventArgs e)
    {
        try
        {
            // Any collection change rebuilds the whole item list regardless of the change's
            // action.
            this.ParseItems(this.ItemsSource);
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private void OnRadioButtonChecked(object? sender, RoutedEventArgs e)
    {
        try
        {
            // Checked events raised by programmatic IsChecked updates in UpdateRadioButtons are
            // ignored here.
            if (this._isUpdatingSelection)
            {
                return;
            }

            // The button's Tag holds the index of its item in _items.
            if (sender is RadioButton rb && rb.Tag is int index && index != this._selectedIndex)
            {
                this._isUpdatingSelection = true;
                try
                {
                    this.SetSelection(index, updateBinding: true, updateUI: true, animate: true);
                }
                finally
                {
                    this._isUpdatingSelection = false;
                }
                // Ensure focus is on the HorizontalSelect control so that subsequent
                // keyboard events go here rather than to the clicked radio button.
                this.Focus();
                // A mouse pick clears the keyboard highlight.
                this._isKeyboardNavigating = false;
                this.UpdateFocusHighlight();
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private static void OnItemsSourceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not HorizontalSelect control)
        {
            return;
        }

        try
        {
            // Moves the subscription from the old collection to the new one, then reparses items
            // against the current SelectedItem.
            if (e.OldValue is INotifyCollectionChanged oldNcc)
            {
                oldNcc.CollectionChanged -= control.OnItemsCollectionChanged;
            }

            if (e.NewValue is INotifyCollectionChanged newNcc)
            {
                newNcc.CollectionChanged += control.OnItemsCollectionChanged;
            }

            control.ParseItems(e.NewValue as IEnumerable);
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private static void OnSelectedItemChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // Returns when the change came from SetSelection writing SelectedItem back.
        if (d is not HorizontalSelect control || control._isUpdatingSelection)
        {
            return;
        }

        try
        {
            // With no items the value is left as it is. ParseItems resolves it once items arrive.
            if (control._items == null || control._items.Count == 0)
            {
                return;
            }

            int newIndex = e.NewValue == null ? -1 : control.ResolveSelectedItemIndex(e.NewValue);

            object? previousItem = control.GetItemForIndex(control._selectedIndex);

            // A different index is a normal change. Matching indexes fall through to the two
            // forced cases below.
            if (newIndex != control._selectedIndex)
            {
                control.SetSelection(newIndex, updateBinding: true, updateUI: true, animate: true);
            }
            else if (newIndex < 0)
            {
                // The value did not resolve and nothing was selected, for example SelectedItem "Z"
                // with items "A" and "B". The forced call writes null back to SelectedItem and
                // hides the slider.
                control.SetSelection(-1, updateBinding: true, updateUI: true, animate: true, force: true);
            }
            else if (!ReferenceEquals(e.NewValue, previousItem))
            {
                // The value resolved to the current index through a different object, for example
                // a distinct but equal instance or a string matching by ToString(). The forced
                // call writes the list's own instance back to SelectedItem.
                control.SetSelection(newIndex, updateBinding: true, updateUI: true, animate: true, force: true);
            }
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }

    private static void OnDensityChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        if (d is not HorizontalSelect control)
        {
            return;
        }

        try
        {
            // Density changes the font size and padding baked into each generated button, so the
            // buttons are rebuilt as well.
            control.ApplyDensitySettings();
            control.RegenerateControl();
        }
        catch (Exception ex)
        {
            Log.Error(ex);
        }
    }
}
