/*
 * Base view models supply change notification, a disposed flag and an optional link to the window
 * view model. Derived view models that get a window view model are subscribed to its BoundToUI
 * event and can override the handler to react once the window is bound.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Xml.Serialization;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.Specialized;

namespace BelreVo.SDM.WPF.ViewModels
{
    public abstract class SdmViewModelBase: ViewModelBase
    {
        public SdmWindowViewModel SdmWindowViewModel { get; private set; }

        /// <summary>
        /// A null window view model is logged as a warning only. SdmWindowViewModel then stays null
        /// and no BoundToUI subscription is made.
        /// </summary>
        protected SdmViewModelBase(SdmWindowViewModel sdmWindowViewModel)
        {
            if (sdmWindowViewModel == null)
            {
                Logger.LogWarning($"No window view model was passed in when constructing {GetType().Name}. Is this desired behavior?");
                return;
            }

            SdmWindowViewModel = sdmWindowViewModel;
            SdmWindowViewModel.BoundToUI += SdmWindowViewModelOnBoundToUI;
        }

        #region Event handlers
        

        protected virtual void SdmWindowViewModelOnBoundToUI(SdmWindowViewModel sdmWindowViewModel, Model.Interface.IWindowAbstraction parameter)
        {
            
        }
        #endregion

    }
    public abstract class ViewModelBase : INotifyPropertyChanged, IDisposable
    {
        [XmlIgnore]
        public bool IsDisposed { get; protected set; }

        [XmlIgnore]
        public virtual string DisplayName { get; protected set; }

        /// <summary>
        /// Defaults to false, and the setter is private, so only an override can make invalid names
        /// throw.
        /// </summary>
        protected virtual bool ThrowOnInvalidPropertyName { get; private set; }

        /// <summary>
        /// Because of Conditional("DEBUG"), calls to this method are removed from builds without
        /// the DEBUG symbol.
        /// </summary>
        [Conditional("DEBUG")]
        [DebuggerStepThrough]
        public void VerifyPropertyName(string propertyName)
        {
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
            {
                string msg = "Invalid property name: " + propertyName;

                if (ThrowOnInvalidPropertyName)
                {
                    throw new Exception(msg);
                }
            }
        }

        #region IDisposable Implementation

        /// <summary>
        /// Disposal only runs OnDispose, which sets IsDisposed; subclasses override OnDispose to
        /// release their own state.
        /// </summary>
        public virtual void Dispose() => OnDispose();
        #endregion

        #region INotifyPropertyChanged Implementation
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // Copying the delegate to a local keeps it from becoming null between the check and
            // the call if a handler unsubscribes meanwhile.
            PropertyChangedEventHandler handler = PropertyChanged;

            if (handler != null)
            {
                var e = new PropertyChangedEventArgs(propertyName);
                handler(this, e);
            }
        }

        protected virtual void OnDispose()
        {
            IsDisposed = true;
        }
        #endregion
    }
}
