/*
 * Describes one entry in a parameter's reference list. It is either the unset choice, which
 * carries no value, or a named reference with its document value. It formats the entry's display
 * text and tooltip.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Coi.Referencing;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Coi.Panes.References
{
    public class ReferenceBindingItemViewModel : ObservableBase
    {
        public static ReferenceBindingItemViewModel Unset {
            get { return new ReferenceBindingItemViewModel(ReferenceBinding.Unset, null); }
        }

        public static ReferenceBindingItemViewModel Create(String name, DocumentReferenceValue value) {
            Contract.Requires(name != null);
            Contract.Requires(value != null);

            return new ReferenceBindingItemViewModel(ReferenceBinding.Create(name), value);
        }

        private readonly ReferenceBinding _binding;
        private readonly DocumentReferenceValue _value;

        public ReferenceBinding Binding {
            get { return _binding; }
        }

        public String Value {
            get {
                // The unset item has a null value, so this check must stay ahead of any use of
                // _value.
                if (!_binding.IsSet)
                    return ReferencesPaneResources.UnsetReferenceLabel;

                // Prefers the resolved value and falls back to the raw one when the resolved value
                // is empty. For example, name "A" with raw "x" and resolved "" is formatted with
                // "A" and "x".
                var unresolved = String.IsNullOrEmpty(_value.ResolvedValue) ? _value.RawValue : _value.ResolvedValue;
                return String.Format(ReferencesPaneResources.ReferenceItemValueFormat, _binding.ReferenceName, unresolved);
            }
        }

        public String Tooltip {
            get {
                // Uses the description when it is present and not blank, and otherwise the same
                // text as Value.
                if (!_binding.IsSet || String.IsNullOrWhiteSpace(_value.Description))
                    return Value;
                return _value.Description;
            }
        }

        private ReferenceBindingItemViewModel(ReferenceBinding binding, DocumentReferenceValue value) {
            Contract.Requires(binding != null);

            _binding = binding;
            _value = value;
        }
    }
}
