/*
 * Attached property that lets a view model close its window through binding. When the value
 * changes on a Window, a modal dialog receives the value as its DialogResult, and a non-modal one
 * is closed.
 */
using System.Windows;

namespace PelvaRio
{
  static class WindowCloser
  {
    public static readonly DependencyProperty DialogResultProperty =
      DependencyProperty.RegisterAttached("DialogResult", typeof(bool?), typeof(WindowCloser), new PropertyMetadata(null, OnDialogResultChanged));

    private static void OnDialogResultChanged(DependencyObject dependency, DependencyPropertyChangedEventArgs changeEvent)
    {
      Window window = dependency as Window;
      if (window != null)
      {
        // The window's DataContext must be an ApplicationViewModel.
        if ((window.DataContext as ApplicationViewModel).Modal)
        {
          window.DialogResult = changeEvent.NewValue as bool?;
        }
        else
        {
          window.Close();
        }
      }
    }

    public static void SetDialogResult(UIElement element, bool? value)
    {
      element.SetValue(DialogResultProperty, value);
    }

    public static bool? GetDialogResult(UIElement element)
    {
      return (bool?)element.GetValue(DialogResultProperty);
    }
  }
}
