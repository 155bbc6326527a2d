/*
 * Holds the current report selection, made up of an entity, a report class name and a URL anchor,
 * and raises UpdateHandler whenever any part of it is assigned. ReportClass resolves the class
 * name through the report state mapping supplied at construction. Menus such as
 * EntityItemMenuViewModel use the tuple property to change all three parts with a single
 * notification.
 */
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.FuelService.Models;
using System;

namespace BelreVo.TaskPane.Panes.OutlookMain.ViewModels
{
    public class ReportSelectionViewModel
    {
        private readonly ReportStateMapping _reportStateMapping;
        private Entity _selectedEntity;
        private string _reportClassName;
        private string _urlAnchor;

        public event EventHandler<EventArgs> UpdateHandler;

        public Entity SelectedEntity
        {
            get { return _selectedEntity; }
            set
            {
                // Every individual setter raises UpdateHandler, even when the value is unchanged.
                _selectedEntity = value;
                OnUpdate();
            }
        }

        public string ReportClassName
        {
            get { return _reportClassName; }
            set
            {
                _reportClassName = value;
                OnUpdate();
            }
        }

        public string UrlAnchor
        {
            get { return _urlAnchor; }
            set
            {
                _urlAnchor = value;
                OnUpdate();
            }
        }

        public Tuple<Entity, string, string> SelectedEntityAndReportType
        {
            get { return Tuple.Create(_selectedEntity, _reportClassName, _urlAnchor); }
            set
            {
                // Assigning null clears all three parts. Either way the fields are written
                // directly, so listeners get one update instead of three.
                if (value != null)
                {
                    _selectedEntity = value.Item1;
                    _reportClassName = value.Item2;
                    _urlAnchor = value.Item3;
                }
                else
                {
                    _selectedEntity = null;
                    _reportClassName = null;
                    _urlAnchor = null;
                }
                OnUpdate();
            }
        }

        public OutlookStandardPanelReportClass ReportClass
        {
            get
            {
                // A null or empty class name, or a missing mapping, yields null without consulting
                // the mapping. Since the constructor starts the name as "", ReportClass is null
                // until a class is chosen.
                return string.IsNullOrEmpty(_reportClassName) || Mapping == null ? null : Mapping.GetReportClass(_reportClassName);
            }
        }

        public ReportStateMapping Mapping { get { return _reportStateMapping; } }

        public ReportSelectionViewModel(ReportStateMapping reportStateMapping)
        {
            _selectedEntity = null;
            _reportClassName = "";
            _reportStateMapping = reportStateMapping;
            _urlAnchor = null;
        }

        private void OnUpdate()
        {
            if (UpdateHandler != null)
            {
                UpdateHandler(this, EventArgs.Empty);
            }
        }
    }
}
