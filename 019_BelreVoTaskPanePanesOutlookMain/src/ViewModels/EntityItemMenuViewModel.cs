/*
 * Backs the menu for an entity that is already resolved in a text range. The constructor reads the
 * entity mapped at the range's index and decides from the candidate count whether the resolution
 * can be reverted. Report commands set the shared report selection to this entity and a report
 * class. The revert command clears the mapping for the range through UpdateMapping.
 */
using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.Utilities.Atlas;
using System.Windows.Input;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    public class EntityItemMenuViewModel
    {
        private readonly ContentItem _contentItem;
        private TextRange _selectedTextRange;
        private readonly ReportSelectionViewModel _reportSelectionViewModel;
        private readonly FactSearchMenuItemConfig _moreMenuItemConfig;
        private readonly Entity _selectedEntity;
        private readonly bool _revertOptionEnabled;

        private ICommand _revertToUnresolvedCommand;
        private readonly IDictionary<string, ICommand> _reportShowCommands;

        public Entity SelectedEntity
        {
            get { return _selectedEntity; }
        }

        public OutlookHandleType HandleType
        {
            get; private set;
        }

        public ReportStateMapping EntityReportStateMapping
        {
            get { return _reportSelectionViewModel.Mapping; }
        }

        public string Title
        {
            // For example, a key "ABC" and name "Acme" give "ABC - Acme".
            get { return _selectedEntity.UserFriendlyKey + " - " + _selectedEntity.Name; }
        }

        public bool RevertOptionEnabled
        {
            get { return _revertOptionEnabled; }
        }

        public TextRange SelectedTextRange
        {
            get { return _selectedTextRange; }
            set { _selectedTextRange = value; }
        }

        public string EntityTypeAndID
        {
            get
            {
                // With no mapped entity this returns an empty string instead of calling TypeAndID.
                if (_selectedEntity == null)
                {
                    return "";
                }
                return _selectedEntity.TypeAndID();
            }
        }

        public FactSearchMenuItemConfig MoreMenuItemConfig { get { return _moreMenuItemConfig; } }

        /// <summary>
        /// Commands are created on first request and cached per report class name, so repeated
        /// calls for "Summary" return the same RelayCommand instance. A null name yields null and
        /// caches nothing.
        /// </summary>
        public ICommand FetchReportEnableCommand(string reportClassName)
        {
            if (reportClassName == null)
            {
                return null;
            }

            if (_reportShowCommands.ContainsKey(reportClassName))
            {
                return _reportShowCommands[reportClassName];
            }

            ICommand command = new RelayCommand(o => ShowReport(reportClassName));

            _reportShowCommands.Add(reportClassName, command);

            return command;
        }

        public ICommand RevertToUnresolvedCommand
        {
            // The revert command is created on first access and reused afterwards.
            get { return _revertToUnresolvedCommand ?? (_revertToUnresolvedCommand = new RelayCommand(o => RevertToUnresolved())); }
        }

        private void ShowReport(string reportClassName)
        {
            // A single tuple assignment sets the entity and class together and keeps the current
            // UrlAnchor, so UpdateHandler fires once instead of once per field.
            _reportSelectionViewModel.SelectedEntityAndReportType = Tuple.Create(_selectedEntity, reportClassName, _reportSelectionViewModel.UrlAnchor);
        }

        private void RevertToUnresolved()
        {
            // Mapping the range to null leaves its text unresolved.
            _contentItem.EntityToTextRangeMapping.UpdateMapping(_selectedTextRange, null);
        }

        public EntityItemMenuViewModel(ContentItem contentItem, TextRange selectedTextRange, ReportSelectionViewModel reportSelectionViewModel, FactSearchMenuItemConfig moreMenuItemConfig)
        {
            _contentItem = contentItem;
            _selectedTextRange = selectedTextRange;
            _selectedEntity = _contentItem.EntityToTextRangeMapping.Entities[selectedTextRange.Index];
            HandleType = _contentItem.HandleType;
            _reportSelectionViewModel = reportSelectionViewModel;
            ISet<Entity> possibleEntities = _contentItem.EntityToTextRangeMapping.PossibleEntities[selectedTextRange.Contents];
            // With exactly one candidate there is nothing else to pick, so reverting is offered
            // only when the candidate set holds two or more entities.
            _revertOptionEnabled = possibleEntities != null && possibleEntities.Count > 1;
            _reportShowCommands = new Dictionary<string, ICommand>();
            _moreMenuItemConfig = moreMenuItemConfig;
        }
    }
}
