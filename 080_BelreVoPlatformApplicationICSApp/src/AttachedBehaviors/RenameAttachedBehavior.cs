/*
 * An attached boolean IsRenaming starts in-place editing: setting it to true on an
 * InPlaceTextEditor calls Edit, and setting it to false does nothing here. The change handler
 * casts the target to InPlaceTextEditor, so the property only works on that control type.
 */
using System.Windows;
using BelreVo.Platform.Application.ICS.Application.Controls;

namespace BelreVo.Platform.Application.ICS.Application.AttachedBehaviors
{
  internal static class RenameAttachedBehavior
  {
    public static readonly DependencyProperty IsRenamingProperty = DependencyProperty.RegisterAttached(
      "IsRenaming",
      typeof(bool),
      typeof(RenameAttachedBehavior),
      new UIPropertyMetadata(false, OnIsRenamingPropertyChanged));

    public static bool GetIsRenaming(DependencyObject obj)
    {
      return (bool)obj.GetValue(IsRenamingProperty);
    }

    public static void SetIsRenaming(DependencyObject obj, bool value)
    {
      obj.SetValue(IsRenamingProperty, value);
    }

    private static void OnIsRenamingPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs args)
    {
      var textEditor = (InPlaceTextEditor)d;
      if ((bool)args.NewValue)
      {
        textEditor.Edit();
      }
    }
  }
}
