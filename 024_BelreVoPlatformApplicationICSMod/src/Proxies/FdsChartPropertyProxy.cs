using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Proxy exposing an FdsChartProperty to the user interface; most values are bound to the model
    /// object, while Name and IsDeletable are proxy-owned observable values.
    /// </summary>
    public class FdsChartPropertyProxy : ModelProxy
    {
        #region Wazzup?

        protected readonly FdsChartProperty _property;

        /// <summary>
        /// Tracks the model's name; its changes are copied into _name by OnBoundNamePropChange, so
        /// subclasses can decouple the shown name from the model name.
        /// </summary>
        private readonly BoundProperty<string> _boundName;
        private readonly ObservableProperty<string> _name;
        private readonly BoundProperty<string> _formula;
        private readonly BoundProperty<FdsChartPropertyCategoryType> _categoryType;
        private readonly BoundProperty<FdsChartPropertyIdType> _idType;
        private readonly ObservableProperty<bool> _isDeletable;
        private readonly BoundProperty<string> _customId;
        private readonly BoundProperty<bool> _hideFromPropertyLibrary;

        #endregion

        #region Properties

        public string DisplayName { get { return _property.DisplayName; } }
        public string Name { get { return _name.Value; } protected set { _name.Value = value; } }
        public string Formula { get { return _formula.Value; } }
        public FdsChartPropertyCategoryType CategoryType { get { return _categoryType.Value; } }
        public FdsChartPropertyIdType IdType { get { return _idType.Value; } }

        /// <summary>
        /// Whether this FdsChartProperty is user-deletable.
        /// </summary>
        /// <remarks>
        /// This property has to be updated asynchronously because it takes a while to fetch
        /// from remote.  Callers should subscribe to ValueChanged events on this proxy
        /// and respond as needed when IsDeletable changes.
        /// </remarks>
        public bool IsDeletable { get { return _isDeletable.Value; } private set { _isDeletable.Value = value; } }

        /// <summary>
        /// Only refreshes when this property is of the Template subtype
        /// </summary>
        public void RefreshIsDeletableAsync()
        {
            // Only Template properties query the model for deletability; for the other categories
            // the value set after initialization stands.
            if (CategoryType != FdsChartPropertyCategoryType.Template)
            {
                return;
            }

            // The deletability check runs on the model thread, and the result is assigned back on
            // the UI thread, because IsDeletable is observed from the UI.
            Coordinator.ScheduleOnModel(() =>
            {
                var del = _property.IsDeletable();

                Coordinator.ScheduleOnUI(() => IsDeletable = del);
            });
        }

        public string CustomId { get { return _customId.Value; } }
        public bool HideFromPropertyLibrary { get { return _hideFromPropertyLibrary.Value; } }

        #endregion

        #region Actions

        /// <summary>
        /// Set CustomId non-blocking.
        /// This property will change shortly after execution of this method, but may not change immediately on the mainthread.
        /// To listen for this change use the <see cref="ObservablePropertyBase{T}.ValueChanged"/>
        /// event from <see cref="CustomId"/>.
        /// </summary>
        /// <param name="custId">New value for <see cref="CustomId"/>.</param>
        public void SetCustomIdAsync(string custId)
        {
            // Runs on the model thread; the result reaches CustomId only through the binding, so
            // the getter may still return the old value right after this call.
            this.NonChartDirtyActionOnModelThread(() => _property.CustomId = custId);
        }

        /// <summary>
        /// Sets name non-blocking.
        /// This popert will change shortly after execution of this method, but may not change immediately on the mainthread.
        /// To listen for this change use the <see cref="ObservablePropertyBase{T}.ValueChanged"/>
        /// event from <see cref="Name"/>.
        /// </summary>
        /// <param name="name">New value for <see cref="Name"/>.</param>
        public void SetNameAsync(string name)
        {
            this.NonChartDirtyActionOnModelThread(() => _property.Name = name);
        }

        /// <summary>
        /// Sets formula non-blocking.
        /// This popert will change shortly after execution of this method, but may not change immediately on the mainthread.
        /// To listen for this change use the <see cref="ObservablePropertyBase{T}.ValueChanged"/>
        /// event from <see cref="Formula"/>.
        /// </summary>
        /// <param name="formula">New value for <see cref="Formula"/>.</param>
        public void SetFormulaAsync(string formula)
        {
            this.NonChartDirtyActionOnModelThread(() => _property.Formula = formula);
        }

        /// <summary>
        /// Sets IdType non-blocking.
        /// This popert will change shortly after execution of this method, but may not change immediately on the mainthread.
        /// To listen for this change use the <see cref="ObservablePropertyBase{T}.ValueChanged"/>
        /// event from <see cref="IdType"/>.
        /// </summary>
        /// <param name="newValue">New value for <see cref="IdType"/>.</param>
        public void SetIdTypeAsync(FdsChartPropertyIdType newValue)
        {
            this.NonChartDirtyActionOnModelThread(() => _property.IdType = newValue);
        }

        #endregion

        #region Joy, truly

        /// <summary>
        /// Virtual so a subclass can stop the model name from overwriting Name;
        /// SeriesFdsChartPropertyProxy overrides it that way.
        /// </summary>
        protected virtual void OnBoundNamePropChange(object sender, ValueChangedEventArgs<string> args)
        {
            Name = args.NewValue;
        }

        public FdsChartPropertyProxy( FdsChartProperty property, ICoordinator coordinator, IProxyFactory proxyFactory )
            : base( property, coordinator, proxyFactory )
        {
            _property = property;

            _boundName = BindProperty<string>( "BoundName", _property, FdsChartProperty.NamePropertyName );
            // Null from the model becomes an empty string, so Name starts non-null.
            _name = CreateProperty( FdsChartProperty.NamePropertyName, ( _boundName.Value ?? string.Empty ) );
            _formula = BindProperty<string>( FdsChartProperty.FormulaPropertyName, _property );
            _categoryType = BindProperty<FdsChartPropertyCategoryType>( FdsChartProperty.CategoryTypePropertyName, _property );
            _idType = BindProperty<FdsChartPropertyIdType>( FdsChartProperty.IdTypePropertyName, _property );
            _customId = BindProperty<string>( FdsChartProperty.CustomIdPropertyName, _property );
            _hideFromPropertyLibrary = BindProperty<bool>( FdsChartProperty.HidePropertyName, _property );

            // Starts false until initialization completes and dig sets it.
            _isDeletable = CreateProperty( "IsDeletable", false );

            // Subscribed after _name is created, so the handler never runs against an unset field.
            _boundName.ValueChanged += OnBoundNamePropChange;

            // Once initialization finishes, IsDeletable defaults to true for User properties and
            // false for every other category; RefreshIsDeletableAsync can later replace this for
            // Template ones.
            EnsureInitializedAsync()
                .ContinueWith(dig);
        }

        /// <summary>
        /// The Task argument is ignored, so this continuation also runs if initialization faulted
        /// or was cancelled.
        /// </summary>
        bool dig(Task a)
        {
            var del = CategoryType == FdsChartPropertyCategoryType.User;
            if (CategoryType != FdsChartPropertyCategoryType.Template)
            {
                Coordinator.ScheduleOnUI(() => IsDeletable = del);
            }
            return del;
        }

        #endregion
    }
}
