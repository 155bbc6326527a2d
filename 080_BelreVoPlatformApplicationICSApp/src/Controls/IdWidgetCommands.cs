/*
 * Defines the routed commands for the identifier widget's lookup and builder launchers. Each
 * command's display text comes from IdWidgetResources. The commands carry no execution logic
 * themselves. Elements raise them, and CommandBindings further up the element tree decide whether
 * each can run and what it does.
 */
namespace BelreVo.Platform.Application.ICS.Application.Controls
{
    using System.Windows.Input;

    public static class IdWidgetCommands
    {
        /// <summary>
        /// Each command is created once by a static initializer. The getters below always return
        /// that same instance, which CommandBindings need to match commands by reference.
        /// </summary>
        private static RoutedUICommand _LaunchIdentifierLookup = new RoutedUICommand(IdWidgetResources.IL, nameof(LaunchIdentifierLookup), typeof(IdWidgetCommands));
        private static RoutedUICommand _LaunchEquityUniverseBuilder = new RoutedUICommand(IdWidgetResources.EquityUB, nameof(LaunchEquityUniverseBuilder), typeof(IdWidgetCommands));
        private static RoutedUICommand _LaunchDebtUniverseBuilder = new RoutedUICommand(IdWidgetResources.DebtUB, nameof(LaunchDebtUniverseBuilder), typeof(IdWidgetCommands));
        private static RoutedUICommand _LaunchEquityCompositeBuilder = new RoutedUICommand(IdWidgetResources.EquityCB, nameof(LaunchEquityCompositeBuilder), typeof(IdWidgetCommands));
        private static RoutedUICommand _LaunchDebtCompositeBuilder = new RoutedUICommand(IdWidgetResources.DebtCB, nameof(LaunchDebtCompositeBuilder), typeof(IdWidgetCommands));

        /// <summary>
        /// The name passed to each constructor is the name of its public property, so
        /// LaunchIdentifierLookup is the command's Name.
        /// </summary>
        public static RoutedUICommand LaunchIdentifierLookup
        {
            get { return _LaunchIdentifierLookup; }
        }

        public static RoutedUICommand LaunchEquityUniverseBuilder
        {
            get { return _LaunchEquityUniverseBuilder; }
        }

        public static RoutedUICommand LaunchDebtUniverseBuilder
        {
            get { return _LaunchDebtUniverseBuilder; }
        }

        public static RoutedUICommand LaunchEquityCompositeBuilder
        {
            get { return _LaunchEquityCompositeBuilder; }
        }

        public static RoutedUICommand LaunchDebtCompositeBuilder
        {
            get { return _LaunchDebtCompositeBuilder; }
        }
    }
}
