using BelreVo.Platform.Application.ICS.Application.AttachedBehaviors;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    /// <summary>
    /// BenchmarkWidget-specific implementation of the <see cref="KeepFocusAfterEnableToggleBehavior{T}"/> base.
    /// </summary>
    public class BenchmarkWidgetKeepFocusAfterEnableToggleBehavior : KeepFocusAfterEnableToggleBehavior<BenchmarkWidget>
    {
        /// <summary>
        /// Override from base to set focus to the BenchmarkWidget's typeahead element
        /// </summary>
        protected override void SetFocusOnObject()
        {
            // Guarded because the behaviour may run before it is attached or after it is detached.
            if (AssociatedObject != null)
            {
                AssociatedObject.SetFocusToTypeahead();
            }
        }
    }
}
