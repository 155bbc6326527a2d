/*
 * Async counterpart of UserActionRelayCommand: each execution records a usage entry for the action
 * id, with optional custom properties, before starting the wrapped task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using EvtaTra.Utilities;

namespace DMUtilities.Usage
{
    public class UserActionRelayCommandAsync : AsyncRelayCommand<object>
    {
        private readonly string _actionId;
        private readonly Func<Dictionary<string, string>> _customPropertiesBuilder;

        /// <summary>
        /// Creates new instance of the <see cref="UserActionRelayCommandAsync"/> class.
        /// </summary>
        public UserActionRelayCommandAsync(Func<Task> execute, string actionId,
            Func<Dictionary<string, string>> customPropertiesBuilder = null)
            : base(execute)
        {
            if (execute == null)
            {
                throw new ArgumentNullException(nameof(execute));
            }

            // Only null is rejected here, so an empty or whitespace action id is accepted.
            if (actionId == null)
            {
                throw new ArgumentNullException(nameof(actionId));
            }

            _customPropertiesBuilder = customPropertiesBuilder;
            _actionId = actionId;
        }

        public override Task ExecuteAsync(object parameter)
        {
            Dictionary<string, string> customProps = null;

            try
            {
                customProps = _customPropertiesBuilder?.Invoke();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            // Usage is logged synchronously before the task starts, so it is recorded even if the
            // task later fails. A builder failure leaves the properties null.
            Logger.LogActionIdAsUsage(_actionId, customProps);

            return base.ExecuteAsync(parameter);
        }
    }
}
