/*
 * Presents one chart property proxy to the UI, exposing its name, formula, ID settings, category
 * and visibility as values bound to the proxy's named properties. Setters change no local state:
 * they start the proxy's async setter without awaiting it, and the getters keep reading the bound
 * values. The class also acts as an organizing item keyed by Name. Name changes are re-raised as
 * OrganizedValueChanged, and GetCategory turns a name into Plot, Series and component labels for
 * successive grouping depths.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.PropertyLibrary
{
    public class FdsChartPropertyVM : ObservableObject, IOrganizingItem<string>
    {
        private readonly FdsChartPropertyProxy _property;
        private readonly BoundProperty<string> _name;
        private readonly BoundProperty<string> _formula;
        private readonly BoundProperty<FdsChartPropertyIdType> _idType;
        private readonly BoundProperty<string> _customId;
        private readonly BoundProperty<FdsChartPropertyCategoryType> _categoryType;
        private readonly BoundProperty<bool> _isDeletable;
        private readonly BoundProperty<bool> _hideFromPropertyLibrary;

        /// <summary>
        /// Lets callers find the view model wrapping a given proxy; compares with ==.
        /// </summary>
        public bool IsPresenting(FdsChartPropertyProxy modProxy)
        {
            return _property == modProxy;
        }

        public string NameAsTag => Util.MakeTag(Name);

        public string Name
        {
            get { return _name.Value; }
            // The returned task is not awaited; Name still reads the bound _name value, not the
            // value just passed in.
            set { _property.SetNameAsync(value); }
        }

        public string Formula
        {
            get
            { return _formula.Value; }
            set
            {
                _property.SetFormulaAsync(value);
            }
        }

        public FdsChartPropertyIdType IDType
        {
            get
            { return _idType.Value; }
            set
            {
                _property.SetIdTypeAsync(value);
            }
        }

        public string CustomId
        {
            get
            { return _customId.Value; }
            set
            {
                _property.SetCustomIdAsync(value);
            }
        }

        public FdsChartPropertyCategoryType CategoryType
        {
            get
            { return _categoryType.Value; }
        }

        public bool IsDeletable
        {
            get
            {
                return _isDeletable.Value;
            }
        }

        public bool ShowInPropertyLibrary
        {
            get
            {
                return !_hideFromPropertyLibrary.Value;
            }
        }

        /// <summary>
        /// Falls back to Name when the proxy has no display name.
        /// </summary>
        public string DisplayName => _property.DisplayName ?? Name;

        public FdsChartPropertyVM(FdsChartPropertyProxy PropertyModel)
        {
            if (PropertyModel == null)
            {
                throw new ArgumentNullException("Tried to create a propertyVM with a null property.");
            }
            // Created before the bindings and the name handler are set up, so OnNameChange has an
            // event to raise into.
            OrganizedValueChanged = new WeakAwareEvent<ValueChangedEventArgs<string>>();
            _property = PropertyModel;
            _formula = BindProperty<string>(FdsChartProperty.FormulaPropertyName, _property);
            _name = BindProperty<string>(FdsChartProperty.NamePropertyName, _property);
            _idType = BindProperty<FdsChartPropertyIdType>(FdsChartProperty.IdTypePropertyName, _property);
            _categoryType = BindProperty<FdsChartPropertyCategoryType>(FdsChartProperty.CategoryTypePropertyName, _property);
            _isDeletable = BindProperty<bool>(nameof(FdsChartProperty.IsDeletable),_property);
            _customId = BindProperty<string>(FdsChartProperty.CustomIdPropertyName, _property);
            _hideFromPropertyLibrary = BindProperty<bool>(FdsChartProperty.HidePropertyName, _property);
            // Starts a refresh of the deletable flag without awaiting it; RefreshCanDelete sends
            // the same request later.
            _property.RefreshIsDeletableAsync();
            // Name is the organization value, so its changes are passed on as
            // OrganizedValueChanged.
            _name.ValueChanged += OnNameChange;
        }

        internal void RefreshCanDelete()
        {
            _property.RefreshIsDeletableAsync();
        }

        private void OnNameChange(object sender, ValueChangedEventArgs<string> args)
        {
            OrganizedValueChanged?.Invoke(this, args);
        }

        #region IOrganizingItem
        public object OrganizationValue => Name;

        public WeakAwareEvent<ValueChangedEventArgs<string>> OrganizedValueChanged { get; private set; }

        /// <summary>
        /// Depth 0 gives "Plot N" from the number after 'P', depth 1 "Series N" from the number
        /// after 'S', depth 2 "Comp. N" from the number after 'C'; other depths return null. For
        /// example, if the helper reads 2 after 'P', depth 0 gives "Plot 2".
        /// </summary>
        public string GetCategory(int depth, object value)
        {
            var name = (string)value;
            switch (depth)
            {
                case 0:
                    // The helper's return value is ignored here, so the label uses whatever
                    // plotNum holds afterwards, starting from 0.
                    int plotNum = 0;
                    Util.TryGetNumAfterChar(name, 'P', ref plotNum);
                    return "Plot " + plotNum;
                case 1:
                    int seriesNum = 0;
                    Util.TryGetNumAfterChar(name, 'S', ref seriesNum);
                    return "Series " + seriesNum;
                case 2:
                    int compToShowAs = 0;
                    // Unlike depths 0 and 1, a failed parse here returns null instead of a label.
                    if (Util.TryGetNumAfterChar(name, 'C', ref compToShowAs))
                    {
                        return "Comp. " + compToShowAs;
                    }
                    break;
            }
            return null;
        }
        #endregion
    }
}
