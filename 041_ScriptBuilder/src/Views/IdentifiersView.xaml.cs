/*
 * Keeps the ID widget's identifier list and the view model's tickers in step, in both directions.
 * Widget changes run UpdateActions on a background task. currentlyUpdating and updateAgain,
 * guarded by pendingUpdateLock, merge a burst of changes into at most one follow-up run.
 * FinishUpdate, posted to the dispatcher, either starts that run or restores the view model
 * handler and hides the loading indicator. When the view model reports TickersLoaded, the widget
 * is reloaded with its own handlers detached so the reload is not sent back.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using SyneTia;
using GalaSoft.MvvmLight.Messaging;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace ScriptBuilder.Views
{
  using System.ComponentModel;
  
  
  /// <summary>
  /// Interaction logic for IdentifiersView.xaml
  /// </summary>
  public partial class IdentifiersView : UserControl
  {
    /// <summary>
    /// UpdateActions looks up the widget's current sort type here, so that sort type must be one of
    /// these five keys.
    /// </summary>
    private static readonly Dictionary<SyneTia.SortType, SortType> SortEnumMap = new Dictionary<SyneTia.SortType, SortType>() {
          { SyneTia.SortType.eSORT_ASCENDING_BY_NAME, SortType.NAME_ASC },
          { SyneTia.SortType.eSORT_DESCENDING_BY_NAME, SortType.NAME_DESC },
          { SyneTia.SortType.eSORT_ASCENDING_BY_ID, SortType.ID_ASC },
          { SyneTia.SortType.eSORT_DESCENDING_BY_ID, SortType.ID_DESC },
          { SyneTia.SortType.eSORT_NO_SORTING, SortType.NONE },
        };
    private ApplicationViewModel _appVM;
    /// <summary>
    /// The delegates are kept in fields so the same instances can later be removed; a fresh
    /// anonymous delegate would not unsubscribe anything.
    /// </summary>
    private _DLorraNexEvents_IdentifierChangedEventHandler _widgetChangedHandler;
    private EventHandler _widgetClearedHandler;
    private PropertyChangedEventHandler _appVmChangedHandler;
    /// <summary>
    /// Both flags are read and written only under pendingUpdateLock.
    /// </summary>
    private bool currentlyUpdating = false;
    private bool updateAgain = false;
    private object pendingUpdateLock = new object();

    public IdentifiersView()
    {
      this.InitializeComponent();
    }

    private void IdentifiersViewLoaded(object sender, RoutedEventArgs eargs)
    {
      // Loaded can fire more than once, so handlers from an earlier load are removed before new
      // ones are attached, avoiding duplicate subscriptions.
      if (_appVM != null)
      {
        IDWidget.IdentifierChanged -= _widgetChangedHandler;
        IDWidget.ClearedWidget -= _widgetClearedHandler;
        _appVM.PropertyChanged -= _appVmChangedHandler;
      }
      Messenger.Default.Unregister<ApplicationViewModel.TickerMessage>(this);

      //set up the widget
      _appVM = this.DataContext as ApplicationViewModel;
      if (_appVM != null)
      {
        IDWidget.SetArgs(_appVM.IDWidgetArgs.ToArray());
        IDWidget.SetLocalExchange(_appVM.LocalExchange);
        _widgetChangedHandler = delegate (Object s, _DLorraNexEvents_IdentifierChangedEvent e)
        {
          this.OnWidgetUpdate();
        };
        _widgetClearedHandler = delegate (Object s, EventArgs e)
        {
          this.OnWidgetCleared();
        };
        _appVmChangedHandler = delegate (Object s, PropertyChangedEventArgs e)
        {
          this.HandleAppVMPropertyChanged(e.PropertyName);
        };

        IDWidget.IdentifierChanged += _widgetChangedHandler;
        IDWidget.ClearedWidget += _widgetClearedHandler;
        _appVM.PropertyChanged += _appVmChangedHandler;
      }

      Messenger.Default.Register<ApplicationViewModel.TickerMessage>(this, delegate (ApplicationViewModel.TickerMessage m) {
        this.Dispatcher.BeginInvoke((Action)(() =>
        {
          TickersListBox.Items.Refresh();
          TickersListBox.UpdateLayout();
        }), new object[0]);
      });
    }

    private void HandleAppVMPropertyChanged(string propertyName)
    {
      // The reset is posted to the dispatcher with the widget handlers detached, so ClearWidget
      // and SetIdentsArray do not fire OnWidgetCleared or OnWidgetUpdate and push the reloaded
      // list back into the view model.
      if (propertyName == "TickersLoaded")
      {
        //remove the handler temporarily, reset the idwidget with the new idents list then add the handler back
        this.Dispatcher.BeginInvoke((Action<Action>)(DetachWidgetHandlersAndExecute), new Object[] { (Action)(() =>
        {
          //item was selected, lists loaded, reload the values in the widget
          ResetIdWidget();
        })
        });
      }

      if (propertyName == "LocalExchange")
      {
        IDWidget.SetLocalExchange(_appVM.LocalExchange);
      }
    }

    /// <summary>
    /// The finally block reattaches both handlers even if toExecute throws.
    /// </summary>
    private void DetachWidgetHandlersAndExecute(Action toExecute) //action is lambda
    {
      try
      {
        IDWidget.IdentifierChanged -= _widgetChangedHandler;
        IDWidget.ClearedWidget -= _widgetClearedHandler;
        toExecute();
      }
      finally
      {
        IDWidget.IdentifierChanged += _widgetChangedHandler;
        IDWidget.ClearedWidget += _widgetClearedHandler;
      }
    }

    public void ResetIdWidget()
    {
      // For example, tickers with symbols A and B leave the widget holding exactly [A, B] once it
      // is cleared.
      List<String> tickerList = new List<String>(_appVM.WidgetTickers.Select(tick => tick.Symbol));
      IDWidget.ClearWidget();
      IDWidget.SetIdentsArray(tickerList);
    }

    private void OnWidgetCleared()
    {
      ScriptBuilderCommand cmd = _appVM.ClearTickersCommand;
      ScriptBuilderCommandExecutedEventArgs args = _appVM.ClearTickersCommandParam;
      if (cmd.CanExecute(args))
      {
        cmd.Execute(args);
      }
    }

    private void OnWidgetUpdate()
    {
      lock (pendingUpdateLock)
      {
        // A change that arrives during an update only sets the flag, so three quick changes lead
        // to one rerun, which reads the widget's latest list.
        if (currentlyUpdating)
        {
          if (!updateAgain)
          {
            updateAgain = true;
          }
        }
        else
        {
          // The flag is set inside the lock before the task starts, so a second change cannot
          // start a parallel update.
          this.PrepForUpdate();
          Task.Factory.StartNew(this.UpdateActions);
        }
      }
    }

    private void UpdateActions()
    {
      try
      {
        List<String> updatedList = this.IDWidget.GetAllIdentsInOrder();
        SyneTia.SortType widgetSortType = this.IDWidget.CurrentSortType;
        SortType mappedSortType = SortEnumMap[widgetSortType];
        _appVM.UpdateTickers(updatedList.ToList(), mappedSortType);
      }
      finally
      {
        // FinishUpdate is posted in finally, so the flags and indicator are resolved even if
        // reading the widget or UpdateTickers throws.
        this.Dispatcher.BeginInvoke((Action)(() => { FinishUpdate(); }));
      }
    }

    private void PrepForUpdate()
    {
      this.currentlyUpdating = true;
      // The view model handler stays detached during the update, so property changes raised
      // meanwhile do not reset the widget mid-update.
      this.DisableAppVMHandler();
      this._appVM.IsLoadingIndicatorVisible = true;
    }

    private void FinishUpdate()
    {
      lock (pendingUpdateLock)
      {
        // A pending change starts another run while currentlyUpdating stays true; the cycle
        // repeats until a run ends with no change pending.
        if (updateAgain)
        {
          Task.Factory.StartNew(this.UpdateActions);
          updateAgain = false;
        }
        else
        {
          EnableAppVMHandler();
          _appVM.IsLoadingIndicatorVisible = false;
          TickersListBox.Items.Refresh();
          currentlyUpdating = false;
        }
      }
    }

    private void DisableAppVMHandler()
    {
      _appVM.PropertyChanged -= this._appVmChangedHandler;
    }

    private void EnableAppVMHandler()
    {
      _appVM.PropertyChanged += this._appVmChangedHandler;
    }
  }
}
