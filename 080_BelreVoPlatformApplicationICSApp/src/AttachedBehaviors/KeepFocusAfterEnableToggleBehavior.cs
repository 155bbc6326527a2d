/*
 * Gives keyboard focus back to an element after it is disabled and re-enabled. When the element
 * turns disabled while focus is inside it, the behavior records that. On re-enable it queues a
 * Focus call, but only if focus now sits on the element's nearest focusable visual ancestor. Any
 * change to Focusable or visibility clears the record. Handlers are hooked in OnAttached and
 * removed in OnDetaching.
 */
using System;
using System.Windows;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Windows.Automation;
using System.Windows.Input;
using System.Windows.Interactivity;
using System.Windows.Media;

namespace BelreVo.Platform.Application.ICS.Application.AttachedBehaviors
{
  [SuppressMessage(
    "Microsoft.Maintainability",
    "CA1506:AvoidExcessiveClassCoupling",
    Justification = "Interaction triggers do not work.")]
  public class KeepFocusAfterEnableToggleBehavior<T> : Behavior<T> where T : UIElement, IInputElement
  {
    /// <summary>
    /// True from a disable that happened with focus inside until the restoring re-enable, a
    /// Focusable change or a visibility change.
    /// </summary>
    private bool _hadKeyboardFocusOnDisabled;

    protected override void OnAttached()
    {
      base.OnAttached();

      AssociatedObject.IsEnabledChanged += OnEnabledChanged;
      AssociatedObject.FocusableChanged += OnFocusableChanged;
      AssociatedObject.IsVisibleChanged += OnVisibilityChanged;
    }

    protected override void OnDetaching()
    {
      base.OnDetaching();

      AssociatedObject.IsEnabledChanged -= OnEnabledChanged;
      AssociatedObject.FocusableChanged -= OnFocusableChanged;
      AssociatedObject.IsVisibleChanged -= OnVisibilityChanged;
    }

    private void OnEnabledChanged(object sender, DependencyPropertyChangedEventArgs args)
    {
      Contract.Assert(sender == AssociatedObject);

      if ((bool)args.OldValue == (bool)args.NewValue)
      {
        return;
      }

      // Recorded only when not already set, so a repeat disable keeps an earlier true.
      if (!(bool)args.NewValue && !_hadKeyboardFocusOnDisabled)
      {
        _hadKeyboardFocusOnDisabled = AssociatedObject.IsKeyboardFocusWithin;
        return;
      }

      // When focus has moved anywhere other than the first focusable ancestor, nothing is restored
      // and the flag stays set.
      if ((bool)args.NewValue && _hadKeyboardFocusOnDisabled && IsFocusOnFirstFocusableAncestor())
      {
        // The dispatcher runs the focus call and the reset later, after this change handler
        // returns.
        Dispatcher.BeginInvoke(
          new Action(
            () =>
            {
              SetFocusOnObject();
              _hadKeyboardFocusOnDisabled = false;
            }));
      }
    }

    private void OnFocusableChanged(object sender, DependencyPropertyChangedEventArgs args)
    {
      Contract.Assert(sender == AssociatedObject);

      _hadKeyboardFocusOnDisabled = false;
    }


    private void OnVisibilityChanged(object sender, DependencyPropertyChangedEventArgs args)
    {
      Contract.Assert(sender == AssociatedObject);

      _hadKeyboardFocusOnDisabled = false;
    }

    private bool IsFocusOnFirstFocusableAncestor()
    {
      return GetFirstFocusableAncestor(AssociatedObject) == Keyboard.FocusedElement;
    }

    /// <summary>
    /// Starts from the element's visual parent and climbs. It returns null when no ancestor is
    /// focusable, and then the caller's check passes only if no element has keyboard focus.
    /// </summary>
    private IInputElement GetFirstFocusableAncestor(DependencyObject obj)
    {
      DependencyObject parent = VisualTreeHelper.GetParent(obj);

      // walk up the tree
      while (parent != null)
      {
        var ie = parent as IInputElement;

        // first ancestor that can receive focus
        if (ie != null && ie.Focusable)
        {
          return ie;
        }

        parent = VisualTreeHelper.GetParent(parent);
      }

      return null;
    }

    /// <summary>
    /// Virtual so a subclass can send focus to a different target.
    /// </summary>
    protected virtual void SetFocusOnObject()
    {
      if (AssociatedObject != null)
      {
        AssociatedObject.Focus();
      }
    }
  }
}
