/*
 * Lets one application parameter be bound to a document reference by choosing from a list. The
 * list holds an unset entry followed by one entry for each reference from the engine's provider.
 * Choosing an entry binds or unbinds the parameter in the engine's binder. The list is rebuilt
 * when the provider reports changed references, and the selection moves when the binder reports a
 * new binding for this parameter, so the view follows changes made elsewhere.
 */
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using BelreVo.Platform.Application.ICS.Core;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Coi.Panes.References
{
    public class ParameterBindingViewModel : ObservableBase
    {
        private readonly ReferenceEngine _refEngine;
        private readonly ApplicationParameter _param;
        private readonly BulkObservableCollection<ReferenceBindingItemViewModel> _references;

        private ReferenceBindingItemViewModel _selectedReference;

        public ApplicationParameter Parameter {
            get { return _param; }
        }

        public String Label {
            get { return String.Format(ReferencesPaneResources.ParameterLabelFormat, Parameter.Descriptor.Name); }
        }

        public ReferenceBindingItemViewModel SelectedReference {
            get { return _selectedReference; }
            // Assigning null keeps the current item, so after the first Select, Update never sees
            // a null selection.
            set { SetProperty(ref _selectedReference, value ?? _selectedReference); }
        }

        public ReadOnlyObservableCollection<ReferenceBindingItemViewModel> References {
            // Wraps the live backing collection on each read, so bound views see later resets
            // while the list stays closed to writes.
            get { return new ReadOnlyObservableCollection<ReferenceBindingItemViewModel>(_references); }
        }

        public ParameterBindingViewModel(ReferenceEngine refEngine, ApplicationParameter param) {
            Contract.Requires(refEngine != null);
            Contract.Requires(param != null);
            _refEngine = refEngine;
            _param = param;
            _references = new BulkObservableCollection<ReferenceBindingItemViewModel>();

            // The items must exist before Select searches them for the current binding. The
            // subscriptions come afterwards, so building the object does not react to its own
            // first selection.
            CreateItems();
            var binding = _refEngine.Binder.GetBinding(param);
            Select(binding);

            _refEngine.Provider.ReferencesChanged += WeakEventHandler.Wrap(this, new EventHandler(OnReferencesChanged));
            _refEngine.Binder.BindingChanged += WeakEventHandler.Wrap<ReferenceBindingEventArgs>(this, OnBindingChanged);

            // We don't trigger onChange since the above call to Select has already set SelectedReference.
            this.Bind(v => v.SelectedReference, _ => Update(), initialize: false);
        }

        private void CreateItems() {
            var list = new List<ReferenceBindingItemViewModel>();
            // A fresh unset item always goes first, and Select falls back to it when the binding
            // matches no reference.
            list.Add(ReferenceBindingItemViewModel.Unset);
            list.AddRange(_refEngine.Provider.References.Select(kv => ReferenceBindingItemViewModel.Create(kv.Key, kv.Value)));

            _references.Reset(list);
        }

        private void Select(ReferenceBinding binding) {
            ReferenceBindingItemViewModel binder = this.References.FirstOrDefault(r => r.Binding == binding);
            // Falls back to the unset entry, for example when the bound reference has left the
            // provider or the binding is null.
            if (binder == null)
                binder = this.References.First(r => !r.Binding.IsSet);
            SelectedReference = binder;
        }

        private void Update() {
            // An unset selection removes the parameter's binding instead of binding it to a name.
            if (!SelectedReference.Binding.IsSet) {
                _refEngine.Binder.Unbind(_param);
                return;
            }

            _refEngine.Binder.Bind(_param, SelectedReference.Binding.ReferenceName);
        }

        private void OnReferencesChanged(Object sender, EventArgs e) {
            // We clear the reference in CreateItems(); hold a copy and restore it
            ReferenceBinding currentReference = SelectedReference == null ? null : SelectedReference.Binding;
            CreateItems();
            Select(currentReference);
        }

        private void OnBindingChanged(Object sender, ReferenceBindingEventArgs e) {
            // Events for other parameters are ignored.
            if (e.Parameter != _param.Identifier)
                return;
            Select(e.NewBinding);
        }
    }
}
