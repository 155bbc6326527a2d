/*
 * Wraps a relay command so that each execution first records a usage entry for the action id, with
 * optional custom properties, and then runs the action.
 */
using System;
using System.Collections.Generic;
using EvtaTra.Utilities;

namespace DMUtilities.Usage
{
    public class UserActionRelayCommand : RelayCommand
    {
        private readonly string _actionId;
        private readonly Func<Dictionary<string, string>> _customPropertiesBuilder;

        /// <summary>
        /// Creates new instance of the <see cref="UserActionRelayCommand"/> class.
        /// </summary>
        public UserActionRelayCommand(Action execute, string actionId,
            Func<Dictionary<string, string>> customPropertiesBuilder = null)
            : base(execute)
        {
            if (execute == null)
            {
                throw new ArgumentNullException(nameof(execute));
            }

            // Null, empty and whitespace ids are all rejected.
            if (string.IsNullOrWhiteSpace(actionId))
            {
                throw new ArgumentNullException(nameof(actionId));
            }

            _customPropertiesBuilder = customPropertiesBuilder;
            _actionId = actionId;
        }

        public override void Execute(object parameter)
        {
            Dictionary<string, string> customProps = null;

            // A failing properties builder is logged and the usage entry is still written with
            // null properties, so logging never stops the command from running.
            try
            {
                customProps = _customPropertiesBuilder?.Invoke();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            Logger.LogActionIdAsUsage(_actionId, customProps);

            base.Execute(parameter);
        }
    }
}
