/*
 * Pushes its DateFormat string, "yyyy/MM/dd" by default, into every IDateConverter found among the
 * values of the attached element's own Resources. It does this when attached and again each time
 * DateFormat changes, so converters declared as resources on that element share one format.
 */
using System.Linq;
using System.Windows;
using BelreVo.Platform.Application.ICS.Application.Converters;
using System.Windows.Interactivity;

namespace BelreVo.Platform.Application.ICS.Application.AttachedBehaviors
{
  public class SetDateFormatBehavior : Behavior<FrameworkElement>
  {
    public static readonly DependencyProperty DateFormatProperty =
      DependencyProperty.Register(
        "DateFormat",
        typeof(string),
        typeof(SetDateFormatBehavior),
        new FrameworkPropertyMetadata { DefaultValue = "yyyy/MM/dd", PropertyChangedCallback = (d, e) => { ((SetDateFormatBehavior)d).SyncDateFormat(); } });

    protected override void OnAttached()
    {
      base.OnAttached();

      SyncDateFormat();
    }

    private void SyncDateFormat()
    {
      // A DateFormat change before attachment finds no element; OnAttached applies the current
      // value later.
      if (AssociatedObject == null)
      {
        return;
      }

      foreach (IDateConverter converter in AssociatedObject.Resources.Values.OfType<IDateConverter>())
      {
        converter.DateFormat = DateFormat;
      }
    }

    public string DateFormat { get => (string)GetValue(DateFormatProperty); set => SetValue(DateFormatProperty, value); }
  }
}
