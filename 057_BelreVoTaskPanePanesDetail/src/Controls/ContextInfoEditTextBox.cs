namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System;
  using System.Windows;
  using System.Windows.Controls;
  using System.Windows.Input;
  using System.Windows.Media;
  using BelreVo.TaskPane.Lib;

  #endregion

  /// <summary>
  /// A <see cref="AutoFocusWhenShownTextBox"/> customized for Context Info
  /// Inherits the property to give focus to the control only 1st time the source control is shown
  /// </summary>
  public class ContextInfoEditTextBox : AutoFocusWhenShownTextBox
  {
    #region private properties

    /// <summary>
    /// By default Enter accepts the edit. Set it to false to leave Return to the text box.
    /// </summary>
    private bool _shouldTreatReturnAsAcceptEdit = true;
    #endregion

    #region public properties

    /// <summary>
    /// Gets or sets a value indicating whether the caret should move to the last when
    /// the textbox gets focus.
    /// </summary>
    public bool ShouldMoveCaretToLastWhenGotFocus { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the 'Enter' key should be handled
    /// as a accept edit when the textbox has focus, or vice versa.
    /// </summary>
    public bool ShouldTreatReturnAsAcceptEdit
    {
      get { return this._shouldTreatReturnAsAcceptEdit; }
      set { this._shouldTreatReturnAsAcceptEdit = value; }
    }
    #endregion

    #region event handling

    /// <summary>
    /// Raises the System.Windows.Controls.TextBoxBase.KeyUp event.
    /// </summary>
    /// <param name="e">The event data for the event.</param>
    protected override void OnKeyUp(KeyEventArgs e)
    {
      try
      {
        base.OnKeyUp(e);

        // This gives the focus back to the parent if 'Return' is pressed.
        // Only handle these keys so that the key can still be passed to the text box.
        if (this.ShouldTreatReturnAsAcceptEdit && e.Key == Key.Return || e.Key == Key.Escape)
        {
          // Because && binds tighter than ||, Escape always moves focus, even when
          // ShouldTreatReturnAsAcceptEdit is false. The search starts at the logical Parent and
          // walks the visual tree to the nearest focusable ScrollViewer. If none is found, focus
          // stays here.
          for (DependencyObject? p = this.Parent; p != null; p = VisualTreeHelper.GetParent(p))
          {
            var scv = p as ScrollViewer;

            if (scv != null && scv.Focusable)
            {
              scv.Focus();
              break;
            }
          }
        }
      }
      catch (Exception ex)
      {
        TPLogger.Error("Failed to give the focus to parent UI Element.", ex);
      }
    }

    /// <summary>
    /// Raises the GotKeyboardFocus event.
    /// </summary>
    /// <param name="e">Event data for the event. </param>
    protected override void OnGotKeyboardFocus(KeyboardFocusChangedEventArgs e)
    {
      base.OnGotKeyboardFocus(e);
      try
      {
        // This moves the caret to the last position when the TextBox gets focus.
        if (this.ShouldMoveCaretToLastWhenGotFocus)
        {
          // Puts the caret after the last character. An empty Text gives index 0.
          this.CaretIndex = this.Text.Length;
        }
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }
    }
    #endregion
  }
}
