/*
 * Holds a fixed label and a fixed list of parameter binding view models, shown together as one
 * group.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Coi.Panes.References
{
    public class ParameterBindingGroupViewModel : ObservableBase
    {
        private readonly String _label;
        private readonly ReadOnlyCollection<ParameterBindingViewModel> _paramBindings;

        public String Label {
            get { return _label; }
        }

        public IEnumerable<ParameterBindingViewModel> ParameterBindings {
            get { return _paramBindings; }
        }

        public ParameterBindingGroupViewModel(String label, IEnumerable<ParameterBindingViewModel> parameterBindings) {
            Contract.Requires(label != null);
            Contract.Requires(parameterBindings != null);

            _label = label;
            // The sequence is copied into an array here, so later changes to the source, or a lazy
            // query running again, cannot alter the group, and every enumeration yields the same
            // items.
            _paramBindings = Array.AsReadOnly(parameterBindings.ToArray());
        }
    }
}
