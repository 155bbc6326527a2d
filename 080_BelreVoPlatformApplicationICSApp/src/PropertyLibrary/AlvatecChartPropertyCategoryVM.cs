/*
 * Presents a chart property category proxy as a list of FdsChartPropertyVM and keeps that list in
 * step with the proxy. The constructor binds the category type and subscribes to the proxy's
 * property collection through WeakEventHandler.Wrap. It then hooks the view-model list so that
 * every added VM is observed, and fills it with the properties not marked hidden. Later proxy Add,
 * Remove and Reset notifications are mirrored through the overridable DoAdd and DoRemove. Those
 * changes, and any PropertyChanged from a contained VM, are re-raised through
 * OwnedPropertyChanged. AddProperty and RemoveProperty only ask the proxy, and the list changes
 * when the proxy reports back.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.PropertyLibrary
{
    /// <summary>
    /// Represents a category of a Chart's Properties
    /// </summary>
    public abstract class AlvatecChartPropertyCategoryVM : ObservableObject, IDisposable
    {
        protected readonly ObservableCollectionProperty<FdsChartPropertyVM> _propertiesInCategory;
        protected readonly FdsChartPropertyCategoryProxy _category;
        private readonly BoundProperty<FdsChartPropertyCategoryType> _catType;

        /// <summary>
        /// Replacing the contents goes through Reset of the backing collection, while the list's
        /// change handler below accepts only Add and Remove actions.
        /// </summary>
        public IList<FdsChartPropertyVM> PropertiesInCategory
        {
            get
            {
                return _propertiesInCategory;
            }
            set
            {
                _propertiesInCategory.Reset(value);
            }
        }

        public FdsChartPropertyCategoryType CategoryType
        {
            get { return _catType.Value; }
        }

        /// <summary>
        /// Raised with this category as sender, both for structural changes reported by the proxy
        /// and for property changes of any contained VM.
        /// </summary>
        public WeakAwareEvent<EventArgs> OwnedPropertyChanged = new WeakAwareEvent<EventArgs>();

        protected bool disposed;

        protected AlvatecChartPropertyCategoryVM(FdsChartPropertyCategoryProxy propCategory)
        {
            if (propCategory == null)
            {
                throw new ArgumentNullException("propCategory");
            }

            _category = propCategory;

            _catType = BindProperty<FdsChartPropertyCategoryType>("CategoryType", propCategory);
            
            // Dispose detaches this by wrapping the same target and method again.
            _category.PropertyCollectionChanged.Add(
                WeakEventHandler
                    .Wrap<EventHandler<NotifyCollectionChangedEventArgs>>( this
                                                                         , OnPropCollectionChanged));

            _propertiesInCategory = CreateCollection<FdsChartPropertyVM>("PropertiesInCategory");
            // Attached before the fill loop so that the VMs added by the constructor itself also
            // get their PropertyChanged hooked.
            _propertiesInCategory.Value.CollectionChanged += OnVMPropCollectionChanged;

            // Adds go straight to the list rather than through DoAdd, so subclass overrides of
            // DoAdd are not used during construction.
            foreach (FdsChartPropertyProxy prop in _category.Properties)
            {
                if (!prop.HideFromPropertyLibrary)
                {
                    PropertiesInCategory.Add(new FdsChartPropertyVM(prop));
                }
            }
        }

        /// <summary>
        /// Keeps a PropertyChanged subscription on exactly the VMs in the list: subscribe on Add,
        /// unsubscribe on Remove. Any other action, such as Reset, Replace or Move, throws
        /// InvalidOperationException, so the list may only change one item at a time.
        /// </summary>
        private void OnVMPropCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (FdsChartPropertyVM vm in args.NewItems.Cast<FdsChartPropertyVM>())
                    {
                        vm.PropertyChanged += OnPropertyVMPropChange;
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (FdsChartPropertyVM vm in args.OldItems.Cast<FdsChartPropertyVM>())
                    {
                        vm.PropertyChanged -= OnPropertyVMPropChange;
                    }
                    break;
                default:                    
                    throw new InvalidOperationException("Performed an invalid operation on the colletion of PropertyVMs");
            }
        }

        /// <summary>
        /// Suppressing finalization after an explicit dispose keeps the finalizer from running
        /// Dispose(false) a second time.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeated calls harmless. Both the explicit path and the
        /// finalizer path remove the proxy subscription.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                if (_category != null)
                {
                    _category.PropertyCollectionChanged.Remove(
                        WeakEventHandler
                            .Wrap<EventHandler<NotifyCollectionChangedEventArgs>>( this
                                                                                 , OnPropCollectionChanged));
                }
                disposed = true;
            }
        }
        
        /// <summary>
        /// Each added proxy gets a new VM through DoAdd, and each removed proxy has its presenting
        /// VM passed to DoRemove. Reset rebuilds the list from the proxy. Replace and Move throw.
        /// </summary>
        private void OnPropCollectionChanged(object sender, NotifyCollectionChangedEventArgs args)
        {
            switch (args.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (FdsChartPropertyProxy prop in args.NewItems)
                    {
                        DoAdd(new FdsChartPropertyVM(prop));
                    }
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (FdsChartPropertyProxy proxToRemove in args.OldItems)
                    {
                        // A removed proxy that no view model presents, for example a hidden one
                        // that was never added, is skipped.
                        var vmToRemove = PropertiesInCategory.FirstOrDefault(propVM => propVM.IsPresenting(proxToRemove));
                        if (vmToRemove != null)
                        {
                            DoRemove(vmToRemove);
                        }
                    }
                    break;
                case NotifyCollectionChangedAction.Reset:
                    DoReset();
                    break;
                case NotifyCollectionChangedAction.Replace:
                case NotifyCollectionChangedAction.Move:                    
                default:
                    throw new InvalidOperationException("Performed an invalid operation on the property proxy collection");
            }

            // Reached only for Add, Remove and Reset, because the other actions throw first. The
            // proxy's own event args are forwarded.
            RaiseOwnedPropertyChanged(args);
        }

        private void OnPropertyVMPropChange(object sender, EventArgs args)
        {
            RaiseOwnedPropertyChanged(args); // Simply bubble up the propChanged event
        }

        private void RaiseOwnedPropertyChanged(EventArgs args)
        {
            // Copied to a local before the null check so the check and the call see the same
            // instance.
            var subscribers = OwnedPropertyChanged;

            if (subscribers != null)
            {
                subscribers.Invoke(this, args);
            }
        }

        /// <summary>
        /// Walks backward from the last index so that index i stays valid as items drop out. It
        /// then builds a fresh VM for every property now in the proxy. Each step goes through
        /// DoRemove and DoAdd so that subclasses keep their own structures in step, and each single
        /// change also fires the list's Remove or Add handler.
        /// </summary>
        protected void DoReset()
        {
            for (var i = PropertiesInCategory.Count - 1; i >= 0; i--)
            {
                DoRemove(PropertiesInCategory[i]);
            }

            foreach ( FdsChartPropertyProxy prop in _category.Properties ) 
            {
                var toAdd = new FdsChartPropertyVM(prop);
                DoAdd(toAdd);
            }
        }

        protected virtual void DoAdd(FdsChartPropertyVM propAdded)
        {
            PropertiesInCategory.Add(propAdded);
        }

        protected virtual void DoRemove(FdsChartPropertyVM propRemoved)
        {
            PropertiesInCategory.Remove(propRemoved);
        }

        /// <summary>
        /// Returns the proxy's task, and the VM list only updates once the proxy raises its
        /// collection-changed event.
        /// </summary>
        public Task AddProperty(FdsChartPropertyDefinition lb)
        {
            return _category.AddPropertyAsync(lb);
        }

        public Task RemoveProperty(string propName)
        {
            return _category.RemovePropertyAsync(propName);
        }

        ~AlvatecChartPropertyCategoryVM()
        {
            Dispose(false);
        }
    }
}
