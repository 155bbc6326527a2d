/*
 * Builds the references pane as a list of parameter-binding groups: an optional group for
 * chart-level parameters and one group for each plot that has a supported parameter. The
 * constructor ties the pane's enabled state to whether the chart is empty and subscribes weakly to
 * plot collection changes. It then builds the chart group first and the plot groups after it. On
 * any plot change, the plot groups are discarded and rebuilt, while the chart group, held in a
 * field, is kept, so it stays first in the list.
 */
using BelreVo.Platform.Application.ICS.Application.ChartApplication;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Coi.Panes.References
{
  public class ReferencesPaneViewModel : PaneViewModel
  {
    private readonly ChartProxy _chart;
    private readonly ReferenceEngine _refEngine;
    private readonly ObservableCollection<ParameterBindingGroupViewModel> _paramGroups;
    /// <summary>
    /// Null when no chart parameter is supported; in that case the filter in OnPlotsChanged removes
    /// every group.
    /// </summary>
    private ParameterBindingGroupViewModel _chartGroup;

    public override Uri ImageUri
    {
      get { return new Uri("pack://application:,,,/ICS_CoiComponent;component/Resources/reference-manager-icon.svg", UriKind.Absolute); }
    }

    public ICommand LaunchReferenceEditorCommand
    {
      // A new command is created on each read, wrapping the reference provider's editor launch.
      get { return new StrongRelayCommand(_refEngine.Provider.LaunchEditor); }
    }

    public ReadOnlyObservableCollection<ParameterBindingGroupViewModel> ParameterBindingGroups
    {
      // Each read wraps the same backing collection, so callers see later additions and removals.
      get { return new ReadOnlyObservableCollection<ParameterBindingGroupViewModel>(_paramGroups); }
    }

    public ReferencesPaneViewModel(IServiceProvider services, ReferenceEngine refEngine, ChartProxy chart)
      : base(services)
    {
      Contract.Requires(chart != null);
      Contract.Requires(refEngine != null);

      _chart = chart;
      _refEngine = refEngine;
      _paramGroups = new ObservableCollection<ParameterBindingGroupViewModel>();

      Title = ReferencesPaneResources.PaneTitle;

      // initialize: true applies the current emptiness at once rather than waiting for the first
      // change.
      _chart.WeakBind(
        owner: this,
        source: c => c.IsEmpty,
        target: isEmpty =>
        {
          IsEnabled = !isEmpty;
        },
        initialize: true
      );

      _chart.PlotProxies.CollectionChanged += WeakEventHandler.Wrap(this, OnPlotsChanged);

      CreateChartParameterBindings();
      CreatePlotParameterBindings();
    }

    private void CreateChartParameterBindings()
    {
      var bindingVMs = new List<ParameterBindingViewModel>();

      foreach(var param in CreateAllChartParameters())
      {
        if (param.IsSupported)
        {
          bindingVMs.Add(new ParameterBindingViewModel(_refEngine, param));
        }
      }

      if(bindingVMs.Any())
      {
        _chartGroup = new ParameterBindingGroupViewModel(ReferencesPaneResources.ChartParameterGroupLabel, bindingVMs);
        _paramGroups.Add(_chartGroup);
      }
    }

    private void CreatePlotParameterBindings()
    {
      // A plot whose parameters are all unsupported gets no group, so the group labels can skip
      // numbers.
      for (int plotIndex = 0; plotIndex < _chart.PlotProxies.Count; plotIndex++)
      {
        var bindingVMs = new List<ParameterBindingViewModel>();

        foreach(var param in CreateAllPlotParameters(plotIndex))
        {
          if (param.IsSupported)
          {
            bindingVMs.Add(new ParameterBindingViewModel(_refEngine, param));
          }
        }

        if(bindingVMs.Any())
        {
          var groupName = String.Format(ReferencesPaneResources.PlotParameterGroupLabelFormat, plotIndex + 1); // Convert 0-based index to 1-based group numbers
          _paramGroups.Add(new ParameterBindingGroupViewModel(groupName, bindingVMs));
        }
      }
    }

    private void OnPlotsChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
    {
      // All plot groups are rebuilt rather than applying the change's details, so group numbers
      // keep matching current plot positions after inserts or removals.
      _paramGroups.RemoveWhere(pg => pg != _chartGroup);
      CreatePlotParameterBindings();
    }

    // A limitation of this current implementation is all parameters need to be aware of all other supported
    // parameters in order to find and enforce conflicts.

    private IEnumerable<ChartParameter> CreateAllChartParameters()
    {
      // Enumerated lazily; each enumeration creates fresh parameter objects bound to the chart.
      yield return new PrimaryIdentifierParameter(_chart);
      yield return new ComparisonIdentifierParameter(_chart);
      yield return new SpreadIdentifierParameter(_chart);
      yield return new ChartStartDateParameter(_chart);
      yield return new ChartEndDateParameter(_chart);
      yield return new ChartFrequencyParameter(_chart);
      yield return new ChartCurrencyParameter(_chart);
    }

    /// <summary>
    /// Yields the parameters for the plot at plotIndex, which must be a valid index into
    /// PlotProxies.
    /// </summary>
    private IEnumerable<PlotParameter> CreateAllPlotParameters(int plotIndex)
    {
      yield return new RelativeIdentifierParameter(_chart.PlotProxies[plotIndex]);
    }
  }
}
