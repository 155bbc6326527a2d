/*
 * Trigger action that moves keyboard focus to a targeted IdWidget. At invoke time it chooses
 * between focusing at once and the widget's deferred focus calls for when it becomes visible or
 * enabled.
 */
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class FocusIdWidgetAction : System.Windows.Interactivity.TargetedTriggerAction<Controls.IdWidget>
    {
        public enum FocusCommand
        {
            Default = 0,
            OnVisible,
            OnEnabled
        }

        /// <summary>
        /// Registered without metadata, so the default is the enum's zero value, Default, which
        /// means immediate focus.
        /// </summary>
        public static readonly DependencyProperty FocusCommandProperty = DependencyProperty.Register("FocusType",
            typeof(FocusCommand), typeof(FocusIdWidgetAction));

        public FocusCommand FocusType
        {
            get { return (FocusCommand) GetValue(FocusCommandProperty); }
            set { SetValue(FocusCommandProperty, value); }
        }

        protected override void Invoke(object parameter)
        {
            // With no resolved target the invocation does nothing.
            if (Target != null)
            {
                if (FocusType == FocusCommand.OnEnabled)
                {
                    Target.TakeFocusWhenEnabled();
                }
                else if (FocusType == FocusCommand.OnVisible)
                {
                    Target.TakeFocusWhenVisible();
                }
                else
                {
                    Target.Focus();
                }
            }
        }
    }
}
