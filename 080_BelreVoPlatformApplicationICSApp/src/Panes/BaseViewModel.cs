using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Panes
{
    /// <summary>
    /// Base class for viewmodels that handles calling the coordinator and property change.
    /// </summary>
    public abstract class BaseViewModel : ViewModelBase, IDisposable
    {
        #region Protected Members

        /// <summary>
        /// Maps property names to actions.
        /// </summary>
        protected IDictionary<string, Action<object>> _modelPropertyChangedActions;

        #endregion //Protected Members

        #region Protected Properties

        /// <summary>
        /// A shortcut to the Model coordinator service.
        /// </summary>
        public ICoordinator Coordinator
        {
            // The coordinator is looked up from the service provider on every access.
            get { return Services.GetService<ICoordinator>(); }
        }

        #endregion //Protected Properties

        #region Protected Methods

        /// <summary>
        /// Releases undeleted resources referenced by the view model object.
        /// </summary>
        /// <param name="disposing">Was BaseViewModel disposed.</param>
        protected abstract void Dispose(bool disposing);

        #endregion //Protected Methods

        #region Constructor

        /// <summary>
        /// Default constructor builds a service provider based on make services.
        /// </summary>
        protected BaseViewModel()
            : this(new ServiceProvider())
        {

        }

        /// <summary>
        /// Constructor that takes a service provider.
        /// </summary>
        /// <param name="services">Services to use in this viewmodel.</param>
        internal BaseViewModel(IServiceProvider services)
            : base(services)
        {
            // Derived constructors add their handlers to this map, so it must exist before their
            // bodies run.
            _modelPropertyChangedActions = new Dictionary<string, Action<object>>();
        }

        #endregion //Constructor

        #region Interface

        /// <summary>
        /// Indicates whether the specified object is the model this view model represents.
        /// </summary>
        /// <param name="model">An object to check if it is the model this view model represents.</param>
        /// <returns>True if the specified object is the model this view model represents, otherwise False.</returns>
        public virtual bool ModelIsSameAs(object model)
        {
            return false;
        }  

        /// <summary>
        /// A threadsafe way to handle the property changed on a model.
        /// </summary>
        /// <param name="sender">Model that changed.</param>
        /// <param name="args">Property that changed and a copy of its data.</param>
        public void ModelPropertyChanged(object sender, PropertyChangedWithDataEventArgs args)
        {
            //NOTE: This is done inside a ScheduleOnUI, because it is possible that someone might
            //      call Dispose on the view model between the time the thread threadpool thread checks to see
            //      if ModelIsSameAs and the time it actually calls the ScheduleOnUI.  If the Dispose call has been called,
            //      calling ScheduleOnUI will fail. 
            Coordinator.ScheduleOnUI(() =>
            {
                Action<object> propertyAction;
                // Properties that have no registered action are ignored.
                if (!ModelPropertyChangedActions.TryGetValue(args.Prop, out propertyAction))
                {
                    return;
                }

                propertyAction(args.Data);
            }, TaskCreationOptions.None);
        }

        /// <summary>
        /// Dispose the View Model when it is no longer needed.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Finalization is suppressed because Dispose(true) has already released everything.
            GC.SuppressFinalize(this);
        }
        #endregion //Interface

        #region Protected Properties

        /// <summary>
        /// Maps property names to actions.
        /// </summary>
        protected IDictionary<string, Action<object>> ModelPropertyChangedActions
        {
            get { return _modelPropertyChangedActions; }
        }

        #endregion //Protected Properties
    }
}
