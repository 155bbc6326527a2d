/*
 * Wraps a HostableControl as a bindable pane. Most properties read and write the control's pane
 * state directly and raise notifications only on a real change. Construction starts the pane and
 * builds a close command that only hides it. Hiding also clears Active and Selected, which, unlike
 * Enabled, accept writes only while the pane is visible.
 */
using System;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Manager;

/// <summary>
/// The viewmodel for a Pane
/// </summary>
public class PaneViewModel : ViewModelBase
{
    protected HostableControl mySource;

    string _contextMenuCloseItemHeader;

    public ICommand CloseTabCommand { get; }

    bool _showContextMenu = true;
    bool _showHeader = true;

    /// <summary>
    /// Constructor for the pane viewmodel.
    /// </summary>
    public PaneViewModel(HostableControl source)
    {
        mySource = source;
        // The control is started before anything else reads from it, including DisplayName for the
        // menu header below.
        mySource.PaneStartup();
        // Closing only hides the pane through Visible; the control stays in place and is released
        // only in OnDispose.
        CloseTabCommand = new RelayCommand(
            x =>
            {
                Visible = false;
            });
        // For a control whose DisplayName is Charts this gives "Close Charts tab".
        ContextMenuCloseItemHeader = "Close " + mySource.DisplayName + " tab";
    }

    public string ContextMenuCloseItemHeader
    {
        get { return _contextMenuCloseItemHeader; }
        set 
        { 
            if (value == _contextMenuCloseItemHeader)
            {
                return; 
            }

            _contextMenuCloseItemHeader = value;
            OnPropertyChanged(nameof(ContextMenuCloseItemHeader));
        }
    }

    public bool ShowContextMenu
    {
        get { return _showContextMenu; }
        set 
        {
            if (value == _showContextMenu)
            {
                return;
            }

            _showContextMenu = value;
            OnPropertyChanged(nameof(ShowContextMenu));
        }
    }

    protected override void OnDispose()
    {
        // The view model owns the control, so disposing it disposes the control before the base
        // cleanup runs.
        mySource?.Dispose();
        base.OnDispose();
    }

    public override string DisplayName
    {
        get { return Name; }
    }

    public virtual HostableControl Pane
    {
        get
        {
            return mySource;
        }
        protected set
        {
            mySource = value;
        }
    }

    public System.Windows.Controls.Control StatusControl
    {
        get { return mySource.StatusControl; }
    }

    public virtual string ID
    {
        get { return mySource.ID; }
    }

    public virtual bool Exists
    {
        get 
        {
            return mySource != null;
        }
    }

    public string Name
    {
        get 
        {
            // Adds a leading underscore unless one occurs anywhere in the name: Charts becomes
            // _Charts, while Data_Feed stays as it is.
            if (!mySource.DisplayName.Contains("_"))
            {
                return "_" + mySource.DisplayName;
            }
            else
            {
                return mySource.DisplayName;
            }
        }
    }

    /// <summary>
    /// The visibility of the header and the close button. This is always true for custom docked panes.
    /// </summary>
    public bool ShowHeader
    {
        get { return _showHeader; }
        set
        {
            if (value == _showHeader)
            {
                return;
            }

            _showHeader = value;
            // HeaderVisible is derived from this flag, so bindings to it are told to refresh too.
            OnPropertyChanged(nameof(HeaderVisible));
            OnPropertyChanged(nameof(ShowHeader));
        }
    }

    public bool HeaderVisible
    {
        // True only when the header is enabled and the pane is visible; ShowHeader and Visible
        // both raise its notification.
        get { return ShowHeader && Visible; }
    }

    public bool Visible
    {
        get
        {
            return mySource.PaneVisible;
        }
        set
        {
            if (mySource.PaneVisible != value)
            {
                // Active and Selected must be cleared while the pane is still visible, because
                // their setters ignore writes once PaneVisible is false.
                if (!value)
                {
                    Active = false;
                    Selected = false;
                }
                mySource.PaneVisible = value;
                OnPropertyChanged(nameof(HeaderVisible));
                OnPropertyChanged(nameof(Visible));
            }
        }
    }

    public bool Active
    {
        get { return mySource.PaneActive; }
        set
        {
            // Writes are dropped while the pane is hidden, leaving the control's flag unchanged.
            if (mySource.PaneActive != value && Visible)
            {
                mySource.PaneActive = value;
                OnPropertyChanged(nameof(Active));
            }
        }
    }

    public virtual bool Selected
    {
        get { return mySource.PaneSelected; }
        set
        {
            if (mySource.PaneSelected != value && Visible)
            {
                mySource.PaneSelected = value;
                OnPropertyChanged(nameof(Selected));
            }
        }
    }

    public bool Enabled
    {
        get { return mySource.PaneEnabled; }
        set
        {
            // Unlike Active and Selected, Enabled can change while the pane is hidden.
            if (mySource.PaneEnabled != value)
            {
                mySource.PaneEnabled = value;
                OnPropertyChanged(nameof(Enabled));
            }
        }
    }
}
