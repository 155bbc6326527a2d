/*
 * Builds the command bindings that the constructor adds to CommandBindings, mapping each of the
 * five IdWidgetCommands routed commands to the matching Launch method, which runs a LAUNCH_DLG
 * command on the current widget.
 */
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Controls
{
	public partial class IdWidget
	{
		#region ICommand Setup
		private CommandBinding[] CreateCommandBindings()
		{
			return new[] {
				new CommandBinding(IdWidgetCommands.LaunchIdentifierLookup, (s, e) => this.LaunchIdentifierLookup()),
				new CommandBinding(IdWidgetCommands.LaunchDebtUniverseBuilder, (s, e) => this.LaunchDebtUniverseBuilder()),
				new CommandBinding(IdWidgetCommands.LaunchEquityUniverseBuilder, (s, e) => this.LaunchEquityUniverseBuilder()),
				new CommandBinding(IdWidgetCommands.LaunchDebtCompositeBuilder, (s, e) => this.LaunchDebtCompositeBuilder()),
				new CommandBinding(IdWidgetCommands.LaunchEquityCompositeBuilder, (s, e) => this.LaunchEquityCompositeBuilder()),
			};
		}
		#endregion // ICommand Setup
	}
}
