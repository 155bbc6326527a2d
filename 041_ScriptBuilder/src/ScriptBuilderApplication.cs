/*
 * Hosts the script builder as a WPF component application. CreateRootVisual builds the view model
 * and control, binds the Ctrl hotkeys and forwards home exchange changes from the host. Load and
 * UpdateState feed saved or incoming state into the view model. Closing is blocked while edits are
 * unresolved or a script runs. The window title is settled by a handshake between the Activated
 * event and default TitleMessage messages.
 */
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Threading;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Presentation;
using GalaSoft.MvvmLight.Messaging;

namespace ScriptBuilder
{
  public class ScriptBuilderApplication : WpfComponentApplication
  {
    private ApplicationViewModel _appVM;
    private bool _firstLoad;

    /// <summary>
    /// A utility to ensure correct title displaying when Active is used as a default
    /// APP_TITLE. Active needs to call SetTitle before any other thread in our app, but
    /// when its parameter is an empty string and no title is expected from the Active
    /// side, the window title has to be deferred until after the Activated event
    /// has fired. _titleSet helps to ensure that a rogue deferral does not happen from
    /// the ShowError mechanism. The _titleLock object
    /// synchronizes the SetOrDefer title and guarantees it is excecuted once.
    /// </summary>
    private bool _titleSet;
    /// <summary>
    /// Holds a title waiting for activation, or the marker value once activation has come first.
    /// </summary>
    private string _deferredTitle;
    /// <summary>
    /// Captured at construction so later title updates can be posted back to this thread.
    /// </summary>
    private Dispatcher _mainDispatcher;
    private object _titleLock;

    public ScriptBuilderApplication()
    {
      Closing += OnClosing;
      _firstLoad = true;
      _titleSet = false;
      _deferredTitle = string.Empty;
      _mainDispatcher = Dispatcher.CurrentDispatcher;
      _titleLock = new object();
      // An empty title stands for the activation half of the handshake.
      Activated += (sender, args) => SetOrDeferTitle(string.Empty);

      Messenger.Default.Register<TitleMessage>(this, titleObj =>
      {
        // Default titles go through the once-only handshake; any other title is always applied,
        // posted through the dispatcher.
        if (titleObj.IsResultOfDefault)
        {
          SetOrDeferTitle(titleObj.Content);
        }
        else
        {
          _mainDispatcher.BeginInvoke(new Action(() => { Title = titleObj.Content; }));
        }
      });
    }

    /// <summary>
    /// Whichever of activation and the title arrives second sets Title, then _titleSet ignores all
    /// later calls. Example: title "X" first is stored, and the next activation sets "X".
    /// Activation first stores the marker, and "X" then posts Title = "X". Repeated activations
    /// before any title just keep the marker.
    /// </summary>
    public void SetOrDeferTitle(string title)
    {
      lock (_titleLock)
      {
        if (_titleSet)
        {
          return;
        }

        const string Activated = "ACTIVE_WAS_HERE";

        if (string.IsNullOrEmpty(title))
        {
          if (string.IsNullOrEmpty(_deferredTitle) || _deferredTitle == Activated)
          {
            _deferredTitle = Activated;
          }
          else
          {
            // Applied directly here, unlike the title-second branch, which posts through the
            // dispatcher.
            Title = _deferredTitle;
            _titleSet = true;
          }
        }
        else
        {
          if (_deferredTitle == Activated)
          {
            _mainDispatcher.BeginInvoke(new Action(() => { Title = title; }));
            _titleSet = true;
          }
          else
          {
            _deferredTitle = title;
          }
        }
      }
    }

    public ScriptBuilderControl Control
    {
      get { return RootVisual as ScriptBuilderControl; }
    }

    protected override System.Windows.Media.Visual CreateRootVisual()
    {
      _appVM = new ApplicationViewModel();
      // The view model asks for the window handle on demand and receives it as a string.
      _appVM.NeedAppHwnd += ((s, e) => { GiveAppHwnd(); });
      _appVM.LocalExchange = HostApplicationSettings.HomeExchange;

      var control = new ScriptBuilderControl(_appVM);

      var undoHotkey = new KeyGesture(Key.Z, ModifierKeys.Control);
      var redoHotkey = new KeyGesture(Key.Y, ModifierKeys.Control);
      var openHotkey = new KeyGesture(Key.O, ModifierKeys.Control);
      var saveHotkey = new KeyGesture(Key.S, ModifierKeys.Control);
      var newHotkey = new KeyGesture(Key.N, ModifierKeys.Control);

      var undoBinding = new HotkeyBinding(_appVM.UndoCommand, undoHotkey);
      var redoBinding = new HotkeyBinding(_appVM.RedoCommand, redoHotkey);
      var openBinding = new HotkeyBinding(_appVM.OpenScriptCommand, openHotkey);
      var saveBinding = new HotkeyBinding(_appVM.SaveScriptCommand, saveHotkey);
      var newBinding = new HotkeyBinding(_appVM.NewScriptCommand, newHotkey);

      HotkeyBindings.Add(undoBinding);
      HotkeyBindings.Add(redoBinding);
      HotkeyBindings.Add(openBinding);
      HotkeyBindings.Add(saveBinding);
      HotkeyBindings.Add(newBinding);

      HostApplicationSettings.PropertyChanged +=
        ((s, e) =>
         { 
           HandleHostSettingChanged(e.PropertyName);
         });

      return control;
    }

    // Saves the serialized script to the application state.
    internal void SaveState(IApplicationState state)
    {
      // Load reads this script back only when _firstLoad is set.
      state.Write("SB_WORKSPACE_SERIALIZED_SCRIPT", _appVM.StateJson);
    }

    public override void Load()
    {
      LoadState(State);
    }

    public override void UpdateState(IApplicationState state)
    {
      LoadState(state);
    }

    private void LoadState(IApplicationState state)
    {
      var translatedState = new TranslatedState(state);
      // Only the first load reads the saved script; later updates keep the one being edited.
      translatedState.Load(_firstLoad);
      // Cleared so that every later UpdateState call skips the saved script.
      _firstLoad = false;

      string load;
      translatedState.Values.TryGetValue("LOAD", out load);

      string add;
      translatedState.Values.TryGetValue("ADD", out add);

      string updateItemId;
      translatedState.Values.TryGetValue("UPDATE_ITEM_ID", out updateItemId);

      // LOAD takes precedence over ADD, which takes precedence over UPDATE_ITEM_ID. The value
      // "DEFAULT" opens the default script; any other value is applied as serialized state.
      if (!string.IsNullOrEmpty(load))
      {
        if (load == "DEFAULT")
        {
          _appVM.OpenDefault();
        }
        else
        {
          _appVM.StateJson = load;
        }
      }
      else if (!String.IsNullOrEmpty(add) && _appVM.AttemptLoadSpecified(add))
      {
        if (translatedState.Values.ContainsKey("ADD_COMPONENT"))
        {
          _appVM.AddDeserializedJson(translatedState.Values["ADD_COMPONENT"]);
        }
      }
      else if (!String.IsNullOrEmpty(updateItemId))
      {
        _appVM.UpdateComponent(translatedState.Values);
      }
    }

    private void OnClosing(object sender, ClosingEventArgs e)
    {
      // A false result from the dirty check cancels the close.
      if (!_appVM.CheckForDirty())
      {
        e.Cancel = true;
      }
      else if (_appVM.IsScriptRunning)
      {
        e.Cancel = true;
        // ShowError may be unset, in which case the close is still cancelled but nothing is shown.
        if (_appVM.ShowError != null)
        {
          _appVM.ShowError("Script Builder cannot be closed while a script is running.", "");
        }
      }
      else
      {
        // Cleanup runs only when the close is allowed to go ahead.
        _appVM.CleanupForClose();
      }
    }

    private void GiveAppHwnd()
    {
      _appVM.Hwnd = ApplicationHwnd.ToString();
    }

    private void HandleHostSettingChanged(string name)
    {
      if (name == "HomeExchange")
      {
        _appVM.SetExchange(HostApplicationSettings.HomeExchange);
      }
    }
  }
}
