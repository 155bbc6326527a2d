/*
 * Abstract base for view models that derive from ObservableObject and carry a service provider,
 * fixed at construction, which subclasses reach through the protected Services property.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public abstract class ViewModelBase : ObservableObject
    {
        #region Fields

        private readonly IServiceProvider _Services;

        #endregion //Fields

        #region Properties

        protected IServiceProvider Services
        {
            get
            {
                return _Services;
            }
        }

        #endregion //Properties

        #region Constructors

        protected ViewModelBase(IServiceProvider services)
        {
            // A null provider is rejected here, so Services never hands a subclass a null.
            if(services == null) { throw new ArgumentNullException("services"); }
            _Services = services;
        }

        #endregion //Constructors
    }
}
