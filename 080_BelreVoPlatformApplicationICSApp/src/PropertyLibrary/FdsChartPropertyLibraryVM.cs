/*
 * Wraps a chart property library proxy as a view model that exposes its categories, finds
 * properties by name across them, and forwards user-property edits and saves to the proxy.
 * TransformCollection builds the category view models from the proxy's "Categories" collection
 * through CatVmFromProxy. That method also subscribes to each category's OwnedPropertyChanged, so
 * a change inside any category comes out as this object's ChildPropertyChanged. Lookups read
 * AllCategories, which still holds the template category that PropertyCategories hides. Dispose or
 * the finalizer disposes the category view models, guarded by the disposed flag.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.PropertyLibrary
{
    public class FdsChartPropertyLibraryVM : ObservableObject, IDisposable
    {
        /// <summary>
        /// Category view models kept in step with the proxy's categories; AllCategories and every
        /// lookup read its current Value.
        /// </summary>
        private readonly TransformedCollectionProperty<FdsChartPropertyCategoryProxy, AlvatecChartPropertyCategoryVM>
            _propertyCategories;

        private readonly FdsChartPropertyLibraryProxy _propLibrary;

        /// <summary>
        /// Hides the template category from callers; Except compares by default equality, and
        /// TemplateCategory throws if no category has the Template type.
        /// </summary>
        public IEnumerable<AlvatecChartPropertyCategoryVM> PropertyCategories
            =>
                _propertyCategories.Value.Except(new ChartCategoryVM[]
                    {
                        TemplateCategory
                    });

        private IEnumerable<AlvatecChartPropertyCategoryVM> AllCategories => _propertyCategories.Value;

        public FdsChartPropertyLibraryVM(FdsChartPropertyLibraryProxy PropLibrary)
        {
            if (PropLibrary == null)
            {
                throw new ArgumentNullException(nameof(PropLibrary));
            }
            _propLibrary = PropLibrary;
            // Assigned last, so if the constructor throws first this field stays null, and
            // OnDispose checks for that.
            _propertyCategories = TransformCollection<FdsChartPropertyCategoryProxy, AlvatecChartPropertyCategoryVM>("Categories", _propLibrary, CatVmFromProxy);
        }

        private AlvatecChartPropertyCategoryVM CatVmFromProxy(FdsChartPropertyCategoryProxy prox)
        {
            AlvatecChartPropertyCategoryVM VM;
            // Series proxies get a SeriesCategoryVM; every other proxy is cast to
            // ChartFdsChartPropertyCategoryProxy, so any other proxy type throws
            // InvalidCastException here.
            if (prox is SeriesFdsChartPropertyCategoryProxy)
            {
                VM = new SeriesCategoryVM((SeriesFdsChartPropertyCategoryProxy)prox);
            }
            else
            {
                VM = new ChartCategoryVM((ChartFdsChartPropertyCategoryProxy)prox);
            }
            // Forwards the category's change notifications through OnCategoryPropertyChanged, with
            // the handler wrapped by WeakEventHandler.Wrap bound to this instance rather than
            // added directly.
            VM.OwnedPropertyChanged.Add(WeakEventHandler.Wrap<EventHandler<EventArgs>>(this, OnCategoryPropertyChanged));
            // Raised once for each category built, before it is returned to the collection.
            RaiseChildPropertyChanged(EventArgs.Empty);
            return VM;
        }

        AlvatecChartPropertyCategoryVM GetCategory(FdsChartPropertyCategoryType type)
        {
            // First throws InvalidOperationException when no category has this type, so
            // UserCategory and TemplateCategory throw rather than return null then; if several
            // match, the first in collection order wins.
            return AllCategories.Where(category => category.CategoryType == type).First();
        }

        private void OnCategoryPropertyChanged(object sender, EventArgs args)
        {
            RaiseChildPropertyChanged(args);
        }

        private void RaiseChildPropertyChanged(EventArgs args)
        {
            this.ChildPropertyChanged?.Invoke(this, args);
        }

        public WeakAwareEvent<EventArgs> ChildPropertyChanged = new WeakAwareEvent<EventArgs>();

        /// <summary>
        /// Null if the User category is not a ChartCategoryVM; AddUserProperty and
        /// RemoveUserProperty both call through this property.
        /// </summary>
        public ChartCategoryVM UserCategory=> GetCategory(FdsChartPropertyCategoryType.User) as ChartCategoryVM;

        private ChartCategoryVM TemplateCategory=> GetCategory(FdsChartPropertyCategoryType.Template) as
                    ChartCategoryVM;

        #region FacadeMethods

        /// <summary>
        /// Compares the name exactly, without the angle-bracket trimming that GetProperty applies.
        /// </summary>
        public bool PropertyExists(string PropertyName) => AllCategories.SelectMany(c => c.PropertiesInCategory).Any(p => p.Name == PropertyName);

        /// <summary>
        /// Strips leading and trailing '&lt;' and '&gt;' before matching, so "&lt;Rate&gt;" finds a
        /// property named Rate; returns the first match in category order, or null if there is
        /// none.
        /// </summary>
        public FdsChartPropertyVM GetProperty(string propertyName)
            => AllCategories.SelectMany(cat => cat.PropertiesInCategory, (cat, prop) => new {cat, prop})
                .Where(a => a.prop.Name == propertyName.Trim('<', '>'))
                .Select(a => a.prop).FirstOrDefault();

        /// <summary>
        /// Throws if no category has the given type; returns null if that category has no property
        /// with the trimmed name.
        /// </summary>
        public FdsChartPropertyVM GetProperty(string propertyName, FdsChartPropertyCategoryType category)
            => AllCategories.First(cat => cat.CategoryType == category).PropertiesInCategory
                .Where(prop => prop.Name == propertyName.Trim('<', '>')).FirstOrDefault();

        public IEnumerable<FdsChartPropertyVM> GetAllProperties()
            =>
                AllCategories.SelectMany(cat => cat.PropertiesInCategory, (cat, prop) => prop);

        public Task SaveUserProperties()
            => _propLibrary.SavePropertiesAsync();

        public Task AddUserProperty(FdsChartPropertyDefinition lb)
            => UserCategory.AddProperty(lb);
        public Task RemoveUserProperty(string name) => UserCategory.RemoveProperty(name);
        #endregion

        #region Destructors
        ~FdsChartPropertyLibraryVM()
        {
            OnDispose(true);
        }

        private bool disposed = false;

        /// <summary>
        /// Returns early when already disposed or when the categories field was never set, as after
        /// a constructor that threw.
        /// </summary>
        private void OnDispose(bool disposing)
        {
            if (disposed || _propertyCategories == null)
            {
                return;
            }

            // Disposes every category, including the template one hidden from PropertyCategories.
            foreach (var cat in AllCategories)
            {
                cat?.Dispose();
            }

            disposed = true;
        }
        public void Dispose()
        {
            if (!disposed)
            {
                // Suppresses finalization first, so the finalizer does not run OnDispose again
                // after this call.
                GC.SuppressFinalize(this);
                OnDispose(disposing: false);
            }
        }
        #endregion
    }
}
