/*
 * Tri-state checkbox tree over a Source hierarchy. Each node wraps one Source, or a new empty one
 * when given null. On construction it builds child view models and listens for their Enabled
 * changes. A true or false set on a node is pushed down to its children. Child changes are rolled
 * back up as true, false or null (mixed), going by visible children only. The library-list
 * properties collect the names of visible leaves by their enabled state, and Dispose unhooks and
 * disposes every child.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class SourceFilterViewModel : ViewModelBase
    {
        /// <summary>
        /// Enabled and Name read and write this object directly, so changes land on the wrapped
        /// Source.
        /// </summary>
        private Source _source;
        private bool _visible = true;

        public SourceFilterViewModel(Source source)
        {
            if (source != null)
            {
                _source = source;
            }
            else
            {
                _source = new Source();
            }

            SubSources = new ObservableCollection<SourceFilterViewModel>();
            UpdateSubSources();
        }

        protected override void OnDispose()
        {
            ClearSubSources();
            base.OnDispose();
        }

        public string Name
        {
            get
            {
                return _source.Name;
            }
            set
            {
                _source.Name = value;
            }
        }

        public string DisplayedName
        {
            get
            {
                return "_" + _source.Name;
            }
        }

        /// <summary>
        /// Dotted path of names from below the "All Sources" node down to this one. Example: B
        /// under A under "All Sources" gives "A.B".
        /// </summary>
        public string UniqueName {
            get {
              return GetUniqueName(_source);
            }
        }

        public Boolean IsFql
        {
            get
            {
                return _source.IsFql;
            }
        }

        public Boolean IsScreening
        {
            get
            {
                return _source.IsScreening;
            }
        }

        private static string GetUniqueName(Source src) {
            // Recursion stops at a node with no parent or whose parent is named "All Sources", so
            // that top node never shows up in the path.
            if (src.Parent != null && src.Parent.Name != "All Sources") {
              return GetUniqueName(src.Parent) + "." + src.Name;
            }
            return src.Name;
        }

        /// <summary>
        /// Falls back to the name when the description is null or empty.
        /// </summary>
        public string Description
        {
            get
            {
                if (string.IsNullOrEmpty(_source.Description))
                {
                  return _source.Name;
                }
                else
                {
                  return _source.Description;
                }
            }
        }


        /// <summary>
        /// This is null when there are mixed states.
        /// </summary>
        public bool? Enabled
        {
            get
            {
                return _source.Enabled;
            }
            set
            {
                _source.Enabled = value;
                // A null value marks a mixed state and leaves the children as they are.
                if (value == true || value == false) 
                {
                    foreach (SourceFilterViewModel vm in SubSources)
                    {
                        // The parent's handler is detached for each write, so it does not
                        // recompute the parent's state in the middle of the push-down.
                        vm.PropertyChanged -= vm_PropertyChanged;
                        vm.Enabled = value;
                        vm.PropertyChanged += vm_PropertyChanged;
                    }
                }
                // Raised after the children are updated, so listeners see the whole subtree in its
                // new state.
                OnPropertyChanged("Enabled");
            }
        }

        /// <summary>
        /// Will not trigger 
        /// </summary>
        public void SetEnableWithoutPropogating(bool? value)
        {
            _source.Enabled = value;
            OnPropertyChanged("Enabled");
        }

        public void ToggleEnabled()
        {
            // Negating null gives null, which ends up as false: mixed goes to unchecked, true goes
            // to false, false goes to true.
            bool? newValue = !Enabled;
            Enabled = newValue ?? false;
        }
        public bool Visible
        {
            get
            {
                return _visible;
            }
            set
            {
                _visible = value;
                OnPropertyChanged("Visible");
            }
        }

        /// <summary>
        /// Every child's handler is detached before it is disposed, and the collection is then
        /// emptied.
        /// </summary>
        private void ClearSubSources()
        {
            foreach (SourceFilterViewModel vm in SubSources)
            {
                vm.PropertyChanged -= vm_PropertyChanged;
                vm.Dispose();
            }
            SubSources.Clear();
        }

        /// <summary>
        /// Runs only from the constructor; each child builds its own subtree in turn, so the whole
        /// Source tree is mirrored at once.
        /// </summary>
        private void UpdateSubSources()
        {
            ClearSubSources();
            foreach (Source src in _source.SubSources)
            {
                var vm = new SourceFilterViewModel(src);
                vm.PropertyChanged += vm_PropertyChanged;
                SubSources.Add(vm);
            }
        }

        void vm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                // Hidden children do not count. Any visible child that is on or mixed clears
                // allOff, and any visible child that is not fully on clears allOn. Example:
                // visible children true and false give null; if every child is hidden, both flags
                // stay true and the result is true.
                if (e.PropertyName == "Enabled")
                {
                    bool allOn = true;
                    bool allOff = true;
                    foreach (SourceFilterViewModel vm in SubSources) {
                      if (vm.Visible) {
                        if (vm.Enabled == null || vm.Enabled == true) {
                            allOff = false;
                        }
                      }
                      if (vm.Visible) {
                        if (vm.Enabled != true) {
                            allOn = false;
                        }
                      }
                    }
                    if (allOn)
                    {
                        // The non-propagating setter is used so the children this state came from
                        // are not overwritten; the notice it raises still reaches this node's own
                        // parent.
                        SetEnableWithoutPropogating(true);
                    }
                    else if (allOff)
                    {
                        SetEnableWithoutPropogating(false);
                    }
                    else
                    {
                        SetEnableWithoutPropogating(null);
                    }
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Same roll-up as the handler, done depth first, so each child is settled before its
        /// parent reads it; leaves keep their own value.
        /// </summary>
        public void UpdateCheckboxState() {
            if (SubSources.Count == 0) {
                return;
            }
            bool allOn = true;
            bool allOff = true;
            foreach (SourceFilterViewModel vm in SubSources) {
                vm.UpdateCheckboxState();
                if (vm.Visible) {
                  if (vm.Enabled == null || vm.Enabled == true) {
                      allOff = false;
                  }
                }
                if (vm.Visible) {
                  if (vm.Enabled != true) {
                      allOn = false;
                  }
                }
            }
            if (allOn)
            {
                SetEnableWithoutPropogating(true);
            }
            else if (allOff)
            {
                SetEnableWithoutPropogating(false);
            }
            else
            {
                SetEnableWithoutPropogating(null);
            }
        }

        public ObservableCollection<SourceFilterViewModel> SubSources { get; set; }

        /// <summary>
        /// A leaf adds its plain Name, not the dotted path, only when it is on and visible. Inner
        /// nodes ignore their own state and gather from visible children only.
        /// </summary>
        public List<string> LibraryList
        {
            get
            {
                List<String> list = new List<String>();
                if (this.SubSources.Count == 0)
                {
                  if (Enabled == true && Visible) {
                    list.Add(Name); 
                  }
                }
                else
                {
                  foreach (SourceFilterViewModel vm in this.SubSources)
                  {
                      if (vm.Visible) {
                        list.AddRange(vm.LibraryList);
                      }
                  }
                }
                return list;
            }
        }

        /// <summary>
        /// Mirrors LibraryList for leaves set to false; mixed leaves appear in neither list.
        /// </summary>
        public List<string> DisabledLibraryList
        {
            get
            {
                List<String> list = new List<String>();
                if (this.SubSources.Count == 0)
                {
                  if (Enabled == false && Visible) {
                    list.Add(Name); 
                  }
                }
                else
                {
                  foreach (SourceFilterViewModel vm in this.SubSources)
                  {
                      if (vm.Visible) {
                          list.AddRange(vm.DisabledLibraryList);
                      }
                  }
                }
                return list;
            }
        }       
    }
}
