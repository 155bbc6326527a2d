using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Model.Services;

#nullable disable
namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI;

/// <summary>
/// Controls the mutation of a comparison benchmark parameter.
/// </summary>
public class ComparisonIdentifierParameterViewModel : ParameterViewModel<ComparisonIdentifierParameter>
{
	private readonly IServiceProvider _services;

	private BenchmarkIdentifierCollection _identifiers;

	private string _localExchange;

	private IEnumerable<string> _identifierTypes;

	private ICommand _setIdentifiersCommand;

	private bool _isOperationInProgress;

	/// <summary>
	/// Gets or sets the comparison identifiers.
	/// </summary>
	public BenchmarkIdentifierCollection Identifiers
	{
		get
		{
			return _identifiers;
		}
		set
		{
			SetProperty(ref _identifiers, value, "Identifiers");
		}
	}

	/// <summary>
	/// Gets the set tickers command.
	/// </summary>
	public ICommand SetIdentifiersCommand => _setIdentifiersCommand;

	/// <summary>
	/// Gets the parent HWND for dialogs.
	/// </summary>
	public IntPtr ParentHwnd => _services.GetServiceOrThrow<IApplicationWindow>().Handle;

	/// <summary>
	/// Gets the exchange to use for looking up comparison securities.
	/// </summary>
	/// <value>The local exchange.</value>
	public string LocalExchange
	{
		get
		{
			return _localExchange;
		}
		private set
		{
			SetProperty(ref _localExchange, value, "LocalExchange");
		}
	}

	/// <summary>
	/// Gets the chart behavior's comparison identifier types.
	/// </summary>
	/// <value>The identifier types.</value>
	public IEnumerable<string> IdentifierTypes
	{
		get
		{
			return _identifierTypes;
		}
		private set
		{
			SetProperty(ref _identifierTypes, value, "IdentifierTypes");
		}
	}

	/// <summary>
	/// Gets the benchmark menu.
	/// </summary>
	public BenchmarkMenu BenchmarkMenu
	{
		get
		{
			IStaticResourceManager serviceOrThrow = _services.GetServiceOrThrow<IStaticResourceManager>();
			// Each read looks up the general menu again from the resource manager; the result is
			// not cached.
			string key = BenchmarkMenus.BenchmarkMenuNames[BenchmarkMenus.BenchmarkMenuType.Comparison];
			return serviceOrThrow.BenchmarkMenus.Menus[key];
		}
	}

	/// <summary>
	/// Gets a value indicating whether an operation is in progress.
	/// </summary>
	/// <value><c>true</c> if an operation is in progress; otherwise, <c>false</c>.</value>
	public bool IsOperationInProgress
	{
		get
		{
			return _isOperationInProgress;
		}
		private set
		{
			SetProperty(ref _isOperationInProgress, value, "IsOperationInProgress");
		}
	}
	public ComparisonIdentifierParameterViewModel(IServiceProvider services, ComparisonIdentifierParameter parameter)
		: base(parameter, services.GetServiceOrThrow<IParameterRegistry>())
	{
		_services = services;
		_setIdentifiersCommand = new StrongRelayCommand<BenchmarkIdentifiersChangedEventArgs>(OnIdentifiersChanged);
		// The identifier widget follows the host's home exchange.
		var hostSettings = services.GetServiceOrThrow<IHostSettingsService>();
		OnLocalExchangeChanged(hostSettings.HomeExchange);
		hostSettings.Subscribe(nameof(IHostSettingsService.HomeExchange), (s, e) => OnLocalExchangeChanged(hostSettings.HomeExchange), ThreadType.UI);
		Parameter.WeakBind(this, p => p.Identifiers, OnModelIdentifiersChanged);
		Parameter.Chart.WeakBind(this, c => c.ChartTypeBehavior, OnChartBehaviorChanged);
		var operations = services.GetServiceOrThrow<IOperationManager>();
		operations.BehaviorBegun += OnOperationBehaviorBegun;
		operations.BehaviorCompleted += OnOperationBehaviorCompleted;
	}


	/// <summary>
	/// Sets the identifiers.
	/// </summary>
	/// <param name="e">The <see cref="T:BelreVo.Platform.Application.ICS.Application.Controls.BenchmarkIdentifiersChangedEventArgs" /> instance containing the event data.</param>
	/// <returns>A task that represents the asynchronous operation.</returns>
	public Task SetIdentifiersAsync(BenchmarkIdentifiersChangedEventArgs e)
	{
		Contract.Requires(e != null);
		Task result;
		// Silent changes leave the parameter untouched and return a completed task.
		if (e.Source == BenchmarkIdentifiersChangedSource.Other)
		{
			result = Tasks.NoOp;
		}
		else
		{
			Parameter.Identifiers = e.NewValue;
			// Clearing by the user and a change of local exchange count as user removals; every
			// other source counts as a data removal.
			Parameter.RemovalMode = ((e.Source == BenchmarkIdentifiersChangedSource.UserCleared || e.Source == BenchmarkIdentifiersChangedSource.LocalExchangeChanged) ? TickersChangedRemovalType.TickerDeletion : TickersChangedRemovalType.None);
			result = ApplyUnlessBatchingAsync();
		}
		return result;
	}

	private void UpdateChartBehavior(General.ChartTypeBehavior.ChartBehavior behavior)
	{
		// A null behavior keeps the previous identifier types.
		if (behavior != null)
		{
			IdentifierTypes = behavior.PrimaryIdentifierTypes;
		}
	}

	private void OnOperationBehaviorBegun(object sender, OperationBehaviorEventArgs e)
	{
		// Only datastream operations switch the progress flag, so other operations never show as
		// in progress here.
		if (e.Behavior == OperationBehavior.LongRunning)
		{
			IsOperationInProgress = true;
		}
	}

	private void OnOperationBehaviorCompleted(object sender, OperationBehaviorEventArgs e)
	{
		if (e.Behavior == OperationBehavior.LongRunning)
		{
			IsOperationInProgress = false;
		}
	}

	/// <summary>
	/// Applies any changes and returns a task. This call will result in a more exclusive application operation,
	/// and thus is generally preferred to calling <see cref="M:BelreVo.Platform.Application.ICS.Application.Parameters.UI.ParameterViewModel`1.ApplyUnlessBatchingAsync" />.
	/// </summary>
	/// <returns>A task that represents the asynchronous operation.</returns>
	public override Task ApplyAsync()
	{
		Task task = base.ApplyAsync();
		// After a successful apply, the identifiers are reloaded on the UI thread from the chart's
		// comparison benchmarks, so the view shows what the chart accepted. Faulted or cancelled
		// applies skip this.
		return _services.GetServiceOrThrow<ICoordinator>().ContinueOnUI(task, delegate
		{
			// Only a price chart proxy supplies benchmarks; for any other chart the identifiers
			// stay as they were.
			if (Parameter.Chart is PriceChartProxy priceChartProxy)
			{
				Identifiers = BenchmarkIdentifierCollection.From(priceChartProxy.ComparisonBenchmarks);
			}
		}, TaskContinuationOptions.OnlyOnRanToCompletion);
	}

	private void OnIdentifiersChanged(BenchmarkIdentifiersChangedEventArgs e)
	{
		// The returned task is not awaited, so failures are not observed here.
		SetIdentifiersAsync(e);
	}

	private void OnModelIdentifiersChanged(BenchmarkIdentifierCollection i)
	{
		Identifiers = i;
	}

	private void OnLocalExchangeChanged(string e)
	{
		LocalExchange = e;
	}

	private void OnChartBehaviorChanged(General.ChartTypeBehavior.ChartBehavior b)
	{
		UpdateChartBehavior(b);
	}
}
