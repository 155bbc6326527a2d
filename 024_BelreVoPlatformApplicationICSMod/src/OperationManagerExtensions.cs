/*
 * Wraps the add/remove callback pairs of IOperationManager in disposable handles, so a caller
 * unregisters callbacks by disposing what registration returned.
 */
using BelreVo.Platform.Application.ICS.Core;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model {
    public static class OperationManagerExtensions {
        /// <summary>
        /// Adds both callbacks at once; the handle removes them with the same behavior and delegate
        /// instances, so removal matches the registration.
        /// </summary>
        public static IDisposable RegisterBehaviorCallbacks(this IOperationManager @this,
                                                            OperationBehavior behavior,
                                                            Action onBehaviorBegun,
                                                            Action onBehaviorCompleted) {
            Contract.Requires(@this != null);

            @this.AddBehaviorCallbacks(behavior, onBehaviorBegun, onBehaviorCompleted);
            var disposeHandle = new DisposableHandle(() => @this.RemoveBehaviorCallbacks(behavior, onBehaviorBegun, onBehaviorCompleted));
            return disposeHandle;
        }

        /// <summary>
        /// Registers only a begun callback; disposing the returned handle removes that same
        /// delegate for the behavior.
        /// </summary>
        public static IDisposable RegisterBehaviorCallback(this IOperationManager @this,
                                                    OperationBehavior behavior,
                                                    Action onBehaviorBegun) {
            Contract.Requires(@this != null);

            @this.AddBehaviorBegunCallback(behavior, onBehaviorBegun);
            var disposeHandle = new DisposableHandle(() => @this.RemoveBehaviorBegunCallback(behavior, onBehaviorBegun));
            return disposeHandle;
        }
    }
}
