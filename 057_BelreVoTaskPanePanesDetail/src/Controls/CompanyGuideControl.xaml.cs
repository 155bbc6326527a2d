/*
 * Shows company detail for the current selection and unloads itself when the selection doesn't
 * apply. Context and connection changes go through RefreshOnNewContext to RefreshViewModel.
 * RefreshViewModel checks the connection and the selection value, then hands them to a new
 * Refresher. The Refresher checks the ID against HtmlReportManager patterns and runs the view
 * model's Refresh on a worker through delegate BeginInvoke. Its callback posts either
 * UnloadControl or the identifier update and LoadControl back to the main thread. The view model
 * lives in DataContext and is disposed with the control.
 */
namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System;
  using System.Diagnostics.CodeAnalysis;
  using BelreVo.TaskPane.FuelService;
  using BelreVo.TaskPane.Lib;
  using BelreVo.TaskPane.Lib.Controls;
  using BelreVo.TaskPane.Panes.Detail.ViewModels;
  using BelreVo.Utilities.Atlas;
  using BelreVo.Utilities.Office;

  #endregion

  public partial class CompanyGuideControl : RegionManagerControlBase,
    IContextConnectionChangedHandler, IContextHandler, IContextCoiEventHandler, IContextChangedHandler
  {
    #region construction

    /// <summary>
    /// Initializes a new instance of the <see cref="CompanyGuideControl"/> class.
    /// </summary>
    public CompanyGuideControl()
    {
      InitializeComponent();
      // Storing the view model as DataContext is what CompanyInfo reads back, so XAML bindings and
      // the code share this one instance.
      CompanyInfo = new CompanyGuideViewModel();
      SizingPanel.SetExtraSpacePriority(this, 1);
    }

    #endregion

    #region private methods

    /// <summary>
    /// This method refreshes the company guide based on the current selection.
    /// </summary>
    /// <param name="contextManager">Context Manager</param>
    private void RefreshOnNewContext(ContextManagerBase contextManager)
    {
      // Continues only for a CompanySymbol selection, or a DataItem whose query has the
      // CompanyInformation formula context. A DataItem with a null CurrentQuery gives a null
      // context, so the control unloads.
      if (contextManager.CurrentSelectionContext != ContextSelectionType.CompanySymbol &&
          (contextManager.CurrentSelectionContext != ContextSelectionType.DataItem ||
           contextManager.CurrentQuery?.FormulaContext != BaseFormulaParser.Context.CompanyInformation))
      {
        this.UnloadControl();
      }
      else if (!this.RefreshViewModel(contextManager))
      {
        // A false result means no refresh was started, for example when offline or when the ID
        // fails both patterns, so stale content is removed.
        this.UnloadControl();
      }
    }

    /// <summary>
    /// True when a non-empty id equals the placeholder the user configured for unavailable data.
    /// With ZeroValue, "0" is true and "12" is false; an unknown setting is false.
    /// </summary>
    private static bool IsStringNa(string? id)
    {
      if (string.IsNullOrEmpty(id))
      {
        return false;
      }

      switch (SidebarSettings.DataNA.Value)
      {
        case DataNAType.BelreVoDataNA:
          return id.Equals("-2146826246");
        case DataNAType.ZeroValue:
          return id.Equals("0");
        case DataNAType.CustomString:
          return id.Equals(SidebarSettings.DataNACustomString.Value);
        default:
          return false;
      }
    }

    /// <summary>
    /// Primary refresh workhorse
    /// </summary>
    /// <param name="contextManager"><see cref="ContextManagerBase"/></param>
    private bool RefreshViewModel(ContextManagerBase contextManager)
    {
      try
      {
        if (!contextManager.HasOnlineConnection)
        {
          return false;
        }

        // If CurrentQuery is null here, the dereference throws, the exception is logged below and
        // the method returns false.
        var selectionValue = contextManager.CurrentQuery!.SelectionValue;

        // An empty selection, a view model already disposed to null, or the unavailable-data
        // placeholder yields false, which makes the caller unload.
        if (string.IsNullOrEmpty(selectionValue) || this.CompanyInfo == null || IsStringNa(selectionValue))
        {
          return false;
        }

        var companyFqlFormula = contextManager.CurrentQuery.FqlFormula;

        var refresher = new Refresher(selectionValue, companyFqlFormula, this);

        // True means the asynchronous refresh was started, not that it finished; the outcome
        // arrives in Refresher.RefreshCallBack.
        return refresher.Refresh();
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }

      return false;
    }

    #endregion

    public void UpdateStartUpTiming()
    {
      // Startup timing is reported at most once per control instance; this is called from the
      // refresh callback on the worker thread.
      if (this._isStartupTimingNotified)
      {
        return;
      }

      ContextManagerBase.UpdateStartUpTiming("CompanyDetail", string.Empty, string.Empty);
      this._isStartupTimingNotified = true;
    }

    public override void Dispose()
    {
      try
      {
        base.Dispose();

        // Nulling CompanyInfo also clears DataContext, so later handlers see null and skip their
        // work.
        if (this.CompanyInfo != null)
        {
          this.CompanyInfo.Dispose();
          this.CompanyInfo = null;
        }
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }
    }

    #region private properties

    /// <summary>
    /// Gets or sets the <see cref="CompanyGuideViewModel"/>
    /// </summary>
    private CompanyGuideViewModel? CompanyInfo
    {
      // The as-cast returns null if DataContext holds anything other than this view model type.
      get { return this.DataContext as CompanyGuideViewModel; }
      set { this.DataContext = value; }
    }
    #endregion

    /// <summary>
    /// Handler for context changed
    /// </summary>
    /// <param name="contextManager"><see cref="ContextManagerBase"/></param>
    /// <param name="e"><see cref="SelectionChangedEventArgs"/></param>
    public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
    {
      try
      {
        this.RefreshOnNewContext(contextManager);
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }
    }

    /// <summary>
    /// Handler for COI import done.
    /// </summary>
    /// <param name="contextManager"><see cref="ContextManagerBase"/></param>
    /// <param name="e"><see cref="UnhandledActionIDEventArgs"/></param>
    public void HandleCoiEventFired(ContextManagerBase contextManager, UnhandledActionIDEventArgs e)
    {
      try
      {
        // Acts only on the "RestoreExpanderState" action, and only while the control is loaded and
        // still has a view model.
        if (e.ActionID == "RestoreExpanderState" && this.IsLoaded &&
            this.CompanyInfo != null)
        {
          this.CompanyInfo.RestoreExpandersState();
        }
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }
    }

    /// <summary>
    /// Handler for connection state changed
    /// </summary>
    /// <param name="contextManager"><see cref="ContextManagerBase"/></param>
    /// <param name="e">Details for the connection change Status</param>
    public void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e)
    {
      try
      {
        this.RefreshOnNewContext(contextManager);
      }
      catch (Exception ex)
      {
        TPLogger.Error(ex);
      }
    }

    /// <summary>
    /// Registers this control for context interestingness.
    /// </summary>
    /// <param name="contextManager">The ContextManager</param>
    public virtual void Register(ContextManagerBase contextManager)
    {
      contextManager.RegisterContextHandler(this);
    }

    /// <summary>
    /// Unregisters this control for context interestingness.
    /// </summary>
    /// <param name="contextManager">The ContextManager</param>
    public virtual void Unregister(ContextManagerBase contextManager)
    {
      contextManager.UnregisterContextHandler(this);
    }

    #region Nested Class

    /// <summary>
    /// Holds one ID and formula for a single refresh and carries the result from the worker back to
    /// the main thread.
    /// </summary>
    internal class Refresher
    {
      public Refresher(string id, string? formula, CompanyGuideControl companyInfo)
      {
        this._id = id;
        this._formula = formula;
        this._companyGuideControl = companyInfo;

        HtmlReportManager.Initialize();
      }

      public bool Refresh()
      {
        HtmlReportManager.Initialize();
        this._executeInParallel = false;
        // If HtmlReportManager isn't initialized, both pattern checks are skipped and the refresh
        // proceeds with _executeInParallel false.
        if (HtmlReportManager.IsInitialized)
        {
          // A strict-pattern match sets the identifier before the data refresh starts. A match on
          // only the lenient pattern defers that to UpdateIDLoadControl, and matching neither
          // aborts.
          if (HtmlReportManager.IdPassesRegex(this._id, "CompanyDetailStrict"))
          {
            this._executeInParallel = true;
            this._companyGuideControl!.CompanyInfo!.CompanyIdentifier = this._id;
          }
          else if (!HtmlReportManager.IdPassesRegex(this._id, "CompanyDetail"))
          {
            return false;
          }
        }

        var asyncRefresh = new AsyncRefresh(this._companyGuideControl!.CompanyInfo!.Refresh);
        AsyncCallback callBack = this.RefreshCallBack;
        // The delegate is passed as the async state so the callback can recover it and call
        // EndInvoke.
        asyncRefresh.BeginInvoke(this._formula!, this._id, callBack, asyncRefresh);
        return true;
      }

      private void RefreshCallBack(IAsyncResult result)
      {
        if (!(result.AsyncState is AsyncRefresh asyncRefresh))
        {
          return;
        }

        // EndInvoke returns the view model's Refresh result. On false the control is unloaded, and
        // that UI work is posted to the main thread.
        if (!asyncRefresh.EndInvoke(result))
        {
          MainThread.Post(o =>
          {
            this._companyGuideControl!.UnloadControl();
          });
          return;
        }

        MainThread.Post(o =>
        {
          this.UpdateIDLoadControl();
        });

        // The logging and timing update run on the callback thread, possibly before the posted
        // load has run.
        TPLogger.LogSidebarEvent("DetailDisplayCompanyDetail");
        this._companyGuideControl!.UpdateStartUpTiming();
      }

      private void UpdateIDLoadControl()
      {
        try
        {
          if (!this._executeInParallel)
          {
            // On the non-strict path the identifier is set only now, after the data refresh
            // succeeded.
            this._companyGuideControl!.CompanyInfo.CompanyIdentifier = this._id!;
          }

          // LoadControl runs only once the HTML report reports ready; otherwise this call returns
          // without loading.
          if (!this._companyGuideControl!.HtmlReport.IsReady)
          {
            return;
          }

          this._companyGuideControl.LoadControl();
        }
        catch (Exception ex)
        {
          TPLogger.Error(ex);
        }
      }

      private readonly string? _id;
      private readonly string? _formula;
      private readonly CompanyGuideControl? _companyGuideControl;
      private bool _executeInParallel;
    }

    /// <summary>
    /// Matches the view model's Refresh(formula, symbol) so it can be invoked asynchronously.
    /// </summary>
    private delegate bool AsyncRefresh(string formula, string symbol);
    #endregion
  }
}
