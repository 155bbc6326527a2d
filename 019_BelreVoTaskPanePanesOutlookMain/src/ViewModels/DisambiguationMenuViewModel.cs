/*
 * Backs a menu for choosing which of several candidate entities a piece of text refers to. The
 * constructor copies the candidates for the range's text from the content item's entity mapping
 * into an observable list, and preselects the entity currently mapped at the range's index.
 * Setting SelectedEntity to a different entity writes that choice back into the mapping for the
 * selected range.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using System.Collections.ObjectModel;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    public class DisambiguationMenuViewModel
    {
        private readonly ContentItem _contentItem;
        private TextRange _selectedTextRange;
        private readonly ObservableCollection<Entity> _entities;
        private Entity _selectedEntity;
        private readonly FactSearchMenuItemConfig _moreMenuItemConfig;
        public TextRange SelectedTextRange
        {
            get { return _selectedTextRange; }
            set { _selectedTextRange = value; }
        }

        public ObservableCollection<Entity> Entities
        {
            get { return _entities; }
        }

        public Entity SelectedEntity
        {
            get { return _selectedEntity; }
            set
            {
                Entity prevSel = _selectedEntity;
                _selectedEntity = value;
                // When the new value equals the previous one, the mapping is left alone. When
                // there was no previous selection, any value, null included, is passed to
                // UpdateMapping.
                if (prevSel != null && prevSel.Equals(SelectedEntity))
                {
                    // We haven't really changed the selection from a genuine select
                    // to a disambiguate:  the item list has simply been set.
                    return;
                }
                _contentItem.EntityToTextRangeMapping.UpdateMapping(_selectedTextRange, _selectedEntity);
            }
        }

        public FactSearchMenuItemConfig MoreMenuItemConfig { get { return _moreMenuItemConfig; } }

        public DisambiguationMenuViewModel(ContentItem contentItem, TextRange textRange, FactSearchMenuItemConfig moreMenuItemConfig)
        {
            _contentItem = contentItem;
            _selectedTextRange = textRange;
            _entities = new ObservableCollection<Entity>();
            var entitiesSet = contentItem.EntityToTextRangeMapping.PossibleEntities[textRange.Contents];
            if (entitiesSet.Count == 0)
            {
                // Do not populate context menu with dis-ambiguation options if there are no candidates
                return;
            }
            foreach (Entity entity in entitiesSet)
            {
                _entities.Add(entity);
            }
            // This assigns the field directly, so the setter's UpdateMapping call is not triggered
            // while the menu is being built.
            _selectedEntity = contentItem.EntityToTextRangeMapping.Entities[textRange.Index];
            _moreMenuItemConfig = moreMenuItemConfig;
        }
    }
}
