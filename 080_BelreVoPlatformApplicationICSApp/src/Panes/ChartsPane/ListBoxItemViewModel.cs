/*
 * Base for items in a multi-select list. It creates two observable properties in the constructor:
 * IsSelected, starting false, and Label. They are registered under the names held in the public
 * constants, so bindings and change notifications use matching names.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>
    /// Base implementation for a generic item for a multi select list 
    /// with the ability to selected it and a generic label
    /// </summary>
    internal abstract class ListBoxItemViewModel : BaseViewModel
    {
        #region Constructors

        protected ListBoxItemViewModel(IServiceProvider services)
            : base(services)
        {
            _isSelected = CreateProperty<bool>(IsSelectedPropertyName, false);
            _label = CreateProperty<string>(LabelPropertyName);
        }

        #endregion

        #region Properties

        public const string IsSelectedPropertyName = "IsSelected";
        /// <summary>
        /// Protected so that subclasses can change the selection state directly, without going
        /// through the virtual IsSelected setter.
        /// </summary>
        protected readonly ObservableProperty<bool> _isSelected;
        public virtual bool IsSelected { get => _isSelected.Value; set => _isSelected.Value = value; }

        
        public const string LabelPropertyName = "Label";

        private readonly ObservableProperty<string> _label;
        public string Label { get => _label.Value; set => _label.Value = value; }

        #endregion

        #region Disposing

        private bool _isDisposed;
        /// <summary>
        /// Only records disposal; there is nothing else to release at this level.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;

            _isDisposed = true;
        }

        #endregion
    }
}
