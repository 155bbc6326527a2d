/*
 * Wraps a Pitchly view model and adds sidebar width, placeholder selection and export progress on
 * top of it. The configure and select commands are passed through unchanged, while expand and
 * restore go through the injected expansion service and are mirrored in IsExpanded. The
 * constructor subscribes to the inner view model's events: when auto expand is enabled, the export
 * screen appearing or disappearing drives expansion; exports start and stop the progress meter;
 * and a successful export shrinks the sidebar and clears the selection. The
 * SelectedPlaceholderName setter keeps the selection state and button text consistent.
 */
using System;
using System.ComponentModel;
using System.Windows.Input;
using DMInterfaces.Pitchly;
using DMInterfaces.Pitchly.Models;
using BelreVo.Interop.OfficeProgressMeter;
using BelreVo.TaskPane.RalroMex;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Pitchly.Interfaces;
using BelreVo.TaskPane.Panes.Pitchly.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Pitchly
{
    internal class PitchlySidebarViewModel : ViewModelBase
    {
        private const string PitchlyActionIdPrefix = "Pitchly";
        private const string UsageCoiEventName = "CoiEvent";

        /// <summary>
        /// Width passed to the expansion service while the export preview is shown. It is internal,
        /// so other code in the assembly can read it.
        /// </summary>
        internal const string PreviewPitchlyExportSidebarWidth = "70%";

        private readonly IPitchlyViewModel _pitchlyViewModel;
        private readonly ISidebarExpansionService _sidebarExpansionService;
        private readonly IProgressMeter _progressMeter;
        private bool _isExpanded;
        private string _selectPlaceholderButtonCaption;
        private string _selectPlaceholderButtonTooltip;
        private string _selectedPlaceholderName;
        private bool _isPlaceholderSelected;
        public ICommand ConfigureBrowserCommand { get; }

        public ICommand SelectPlaceholderCommand { get; }

        public ICommand ExpandSidebarCommand { get; }

        public ICommand RestoreOriginalSidebarWidthCommand { get; }

        /// <summary>
        /// Expression-bodied, so each access builds a new RelayCommand. Executing it records a
        /// usage event tagged with the app name, version, bitness and deselect action ID, then sets
        /// SelectedPlaceholderName to null.
        /// </summary>
        public ICommand RemoveSelectedPlaceholderCommand =>
            new RelayCommand(obj =>
            {
                var officeAppInfo = Globals.OfficeApplication.GetOfficeAppInfo();
                var logParameters = new System.Collections.Generic.Dictionary<string, string>
                {
                    {"APP", officeAppInfo.Name},
                    {"AppVersion", officeAppInfo.Version},
                    {"AppBitness", Environment.Is64BitProcess ? "x64" : "x86"},
                    {"ActionID", PitchlyActionIdPrefix + ".DeselectPlaceholder"}
                };

                Log.Usage(UsageCoiEventName, logParameters);

                SelectedPlaceholderName = null;
            });

        public bool IsExpanded
        {
            get { return _isExpanded; }
            set
            {
                // Only IsExpanded suppresses notifications for unchanged values; the other
                // properties raise PropertyChanged on every set.
                if (value == _isExpanded)
                {
                    return;
                }

                _isExpanded = value;
                OnPropertyChanged(nameof(IsExpanded));
            }
        }

        public string SelectPlaceholderButtonCaption
        {
            get { return _selectPlaceholderButtonCaption; }
            set
            {
                _selectPlaceholderButtonCaption = value;
                OnPropertyChanged(nameof(SelectPlaceholderButtonCaption));
            }
        }

        public string SelectPlaceholderButtonTooltip
        {
            get { return _selectPlaceholderButtonTooltip; }
            set
            {
                _selectPlaceholderButtonTooltip = value;
                OnPropertyChanged(nameof(SelectPlaceholderButtonTooltip));
            }
        }

        /// <summary>
        /// This setter drives the whole selection state. A non-blank name such as "Chart 1" marks a
        /// selection, switches the caption to the change text and shows the name as the tooltip.
        /// Null, empty or whitespace counts as no selection: it also clears the inner placeholder
        /// and restores the default caption and tooltip. The name's own notification is raised
        /// last.
        /// </summary>
        public string SelectedPlaceholderName
        {
            get { return _selectedPlaceholderName; }
            set
            {
                _selectedPlaceholderName = value;

                if (!string.IsNullOrWhiteSpace(_selectedPlaceholderName))
                {
                    IsPlaceholderSelected = true;
                    SelectPlaceholderButtonCaption = Resources.ChangePlaceholderCaption;
                    SelectPlaceholderButtonTooltip = _selectedPlaceholderName;
                }
                else
                {
                    IsPlaceholderSelected = false;
                    _pitchlyViewModel.ClearPlaceholder();
                    SelectPlaceholderButtonCaption = Resources.SelectPlaceholderCaption;
                    SelectPlaceholderButtonTooltip = Resources.SelectPlaceholderTooltip;
                }

                OnPropertyChanged(nameof(SelectedPlaceholderName));
            }
        }

        public bool IsPlaceholderSelected
        {
            get { return _isPlaceholderSelected; }
            set
            {
                _isPlaceholderSelected = value;
                OnPropertyChanged(nameof(IsPlaceholderSelected));
            }
        }

        public PitchlySidebarViewModel(IPitchlyViewModel pitchlyViewModel,
            ISidebarExpansionService sidebarExpansionService, IProgressMeter progressMeter)
        {
            _pitchlyViewModel = pitchlyViewModel;
            _sidebarExpansionService = sidebarExpansionService;
            _progressMeter = progressMeter;

            // These are the inner view model's own command instances, so the view executes them
            // directly on it.
            ConfigureBrowserCommand = pitchlyViewModel.ConfigureBrowserCommand;
            SelectPlaceholderCommand = pitchlyViewModel.SelectPlaceholderCommand;
            ExpandSidebarCommand = new RelayCommand(_ => ExpandSidebar());
            RestoreOriginalSidebarWidthCommand = new RelayCommand(_ => RestoreOriginalSidebarWidth());

            // Puts the view model into the no-selection state with the initial caption and
            // tooltip; this also logs a deselect usage event at construction.
            RemoveSelectedPlaceholderCommand.Execute(null);

            _pitchlyViewModel.Exporting += (sender, args) =>
            {
                StartPitchlyProgressMeter();
            };

            // The meter completes whatever the outcome; only a successful export shrinks the
            // sidebar and drops the selection.
            _pitchlyViewModel.Exported += (sender, args) =>
            {
                _progressMeter.Complete(false);
                if (!args.ExportSucceeded)
                {
                    return;
                }

                RestoreOriginalSidebarWidth();
                RemoveSelectedPlaceholderCommand.Execute(null);
                _pitchlyViewModel.ClearPlaceholder();
            };

            ((INotifyPropertyChanged)_pitchlyViewModel).PropertyChanged += (sender, args) =>
            {
                // Only export screen visibility matters here; every other property change is
                // ignored.
                if (args.PropertyName != nameof(_pitchlyViewModel.IsExportScreenVisible))
                {
                    return;
                }

                HandleExportScreenVisibleChange(
                    pitchlyViewModel.IsExportScreenVisible,
                    pitchlyViewModel.AutoExpandCollapsePanel);
            };

            // Selection is asynchronous: the COM object is asked for a placeholder, and the
            // callback stores it in the inner view model before setting the displayed name, which
            // flips the button to its change state.
            _pitchlyViewModel.PlaceholderSelecting += (sender, args) =>
            {
                ((IDmPresLinkPptIGlobal)new DMCOMOffice()).GetPlaceholderToPitchlyExport(placeholder =>
                {
                    _pitchlyViewModel.SetPlaceholder(placeholder);
                    SelectedPlaceholderName = placeholder.Name;
                });
            };
        }

        /// <summary>
        /// With auto expand off, visibility changes leave the width alone. Otherwise, visible
        /// expands to the preview width and hidden restores the original width.
        /// </summary>
        private void HandleExportScreenVisibleChange(bool isExportScreenVisible, bool autoExpandCollapsePanel)
        {
            if (!autoExpandCollapsePanel)
            {
                return;
            }

            if (isExportScreenVisible)
            {
                ExpandSidebar();
            }
            else
            {
                RestoreOriginalSidebarWidth();
            }
        }

        /// <summary>
        /// IsExpanded is set only if the service returns without throwing; errors are logged and
        /// leave the flag unchanged.
        /// </summary>
        private void ExpandSidebar()
        {
            try
            {
                _sidebarExpansionService.ExpandSidebar(PreviewPitchlyExportSidebarWidth);
                IsExpanded = true;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to expand sidebar.", ex);
            }
        }

        private void RestoreOriginalSidebarWidth()
        {
            try
            {
                _sidebarExpansionService.RestoreOriginalSidebarWidth();
                IsExpanded = false;
            }
            catch (Exception ex)
            {
                Log.Error("Failed to restore sidebar width.", ex);
            }
        }

        /// <summary>
        /// Shows the meter with the PowerPoint window handle as its owner. A failure to start is
        /// logged and not thrown back into the Exporting event.
        /// </summary>
        private void StartPitchlyProgressMeter()
        {
            try
            {
                _progressMeter.Start("BelreVo", "Downloading elements from Pitchly",
                        true,
                        Globals.PowerPointApplication.Hwnd.ToInt32(),
                        false);
            }
            catch (Exception ex)
            {
                Log.Error("Failed to start progress meter.", ex);
            }
        }
    }
}
