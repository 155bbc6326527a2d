/*
 * Hosts the hotkey editor as a WPF component application and moves binding data between the host's
 * State store and the dialog. The base Run calls CreateRootVisual, which creates Control. Load
 * then depends on Control already existing, because it hands the parsed data to it. Load reads
 * three JSON strings from State (custom bindings, default binding groups, available key actions)
 * and overlays each custom key action onto the default binding of the same name. On OK,
 * CloseAndSave records that the dialog was not canceled, writes the custom bindings under a
 * separate NewCustomKeyActionBindings key, and closes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using BelreVo.Platform.ApplicationInterface;
using BelreVo.Utilities.Atlas;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Input;



using Newtonsoft.Json;
using HotkeyManager.Models;

namespace HotkeyManager {
    public class HotkeyManagerApplication : BelreVo.Platform.ApplicationInterface.WpfComponentApplication {
        /// <summary>
        /// Serialized shape of one saved override: JSON {"name", "key", "modifiers"}. It pairs a
        /// binding name with the key action that replaces its default.
        /// </summary>
        private class CustomKeyActionBinding {
            [JsonProperty(PropertyName = "name")]
            public string Name { get; set; }

            [JsonProperty(PropertyName = "key")]
            public string Key { get; set; }

            [JsonProperty(PropertyName = "modifiers")]
            public List<string> Modifiers { get; set; }

            public KeyAction GetKeyAction() {
                return new KeyAction(Key, Modifiers);
            }

            /// <summary>
            /// Json.NET uses this constructor when deserializing. Modifiers starts as an empty
            /// list, so an entry with no "modifiers" key still produces a list.
            /// </summary>
            public CustomKeyActionBinding() {
                Modifiers = new List<string>(); /// we do not want this to ever be null.
            }

            public CustomKeyActionBinding(string name, KeyAction keyAction) {
                Name = name;
                Key = keyAction.Key;
                Modifiers = keyAction.Modifiers;
            }
        }

        private HotkeyManagerDialog Control { get; set; }

        /// <summary>
        /// Called by the base Run function, this function creates and returns the WPF control. 
        /// </summary>
        protected override Visual CreateRootVisual() {
            Control = new HotkeyManagerDialog(this);

            return Control;
        }

        /// <summary>
        /// Malformed stored JSON is logged and replaced by an empty list, so the editor opens with
        /// defaults only instead of failing.
        /// </summary>
        private List<CustomKeyActionBinding> LoadCustomKeyActionBindings(
            string json) {

            try {
                return JsonConvert.DeserializeObject<List<CustomKeyActionBinding>>(json);
            } catch (Exception e) {
                Log.Error("LoadKeyActionBindingGroups: Exception thrown - ", e);

                return new List<CustomKeyActionBinding>();
            }
        }


        /// <summary>
        /// This method loads the KeyActionBindingGroups. Only the BoundKeyActions are loaded from the Custom Bindings.
        /// Everything else is loaded from the default bindings defined in the JSON.
        /// </summary>
        private List<KeyActionBindingGroup> LoadKeyActionBindingGroups(
            List<CustomKeyActionBinding> customBindings,
            string defaultBindingsJson) { 
            
            // Any exception in this block, such as unreadable default JSON, returns an empty group
            // list. In that case the custom bindings are discarded as well.
            try {
                var groups = JsonConvert.
                    DeserializeObject<List<KeyActionBindingGroup>>(defaultBindingsJson);

                if (customBindings != null) {
                    foreach (CustomKeyActionBinding bindingJson in customBindings) {
                        // Groups are searched in order, and the break stops at the first group
                        // that has a binding with this name. Custom entries whose name matches no
                        // binding are silently dropped. For example, {name:"Save", key:"S",
                        // modifiers:["Ctrl"]} replaces only the BoundKeyAction of the first
                        // binding found under "Save".
                        foreach (KeyActionBindingGroup group in groups) {
                            KeyActionBinding existingBinding = group.Find(bindingJson.Name);

                            if (existingBinding != null) {
                                existingBinding.BoundKeyAction = bindingJson.GetKeyAction();
                                break;
                            }
                        }
                    }
                }

                return groups;
            } catch (Exception e) {
                Log.Error("LoadKeyActionBindingGroups: Exception thrown - ", e);

                return new List<KeyActionBindingGroup>();
            }
        }

        /// <summary>
        /// There is no try here, so an exception from this parse propagates out of Load.
        /// </summary>
        private List<KeyAction> LoadAvailableKeyActions(string keyActionsJson) {

            var availableKeyActions = JsonConvert.DeserializeObject<List<KeyAction>>(keyActionsJson);
            // UNDEFINED goes in at index 0, so the first entry of the available list is always the
            // "no key" choice that unbound bindings point at.
            availableKeyActions.Insert(0, KeyAction.UNDEFINED);

            return availableKeyActions;
        }

        /// <summary>
        /// Load the hotkey manager with key action bindings.
        /// </summary>
        public override void Load() {
            // The custom bindings are parsed first because LoadKeyActionBindingGroups needs them
            // to overlay onto the defaults.
            var customKeyActionBindingGroupsJsonString = default(string);
            this.State.Read("CustomKeyActionBindings", 
                out customKeyActionBindingGroupsJsonString);

            var customKeyActionBindings = this.LoadCustomKeyActionBindings(customKeyActionBindingGroupsJsonString);

            var defaultKeyActionBindingGroupsJsonString = default(string);
            this.State.Read("DefaultKeyActionBindings", 
                out defaultKeyActionBindingGroupsJsonString);

            var groups = this.LoadKeyActionBindingGroups(customKeyActionBindings, 
                defaultKeyActionBindingGroupsJsonString);

            var availableKeyActionsJsonString = default(string);
            this.State.Read("AvailableKeyActions",
                out availableKeyActionsJsonString);

            var availableKeyActions = this.LoadAvailableKeyActions(availableKeyActionsJsonString);

            // Control was set by CreateRootVisual. The dialog keeps references to these lists and
            // edits them in place.
            this.Control.Load(
                groups, 
                availableKeyActions);
        }

        /// <summary>
        /// A null groups list is logged and nothing is written. An empty list writes "[]".
        /// </summary>
        public void SaveNewCustomKeyActions(List<KeyActionBindingGroup> groups) {
            
            if(groups == null) {
                Log.Error("SaveNewCustomKeyActions: groups was null.");
                return;
            }

            var customKeyActionBindings = new List<CustomKeyActionBinding>();

            foreach (KeyActionBindingGroup group in groups) {
                foreach (KeyActionBinding binding in group.Bindings) {
                    // Only bindings for which IsBoundToCustomKeyAction returns true are persisted.
                    // A later Load therefore rebuilds every other binding from the default JSON.
                    if (binding.IsBoundToCustomKeyAction()) {
                        customKeyActionBindings.Add(
                            new CustomKeyActionBinding(
                                binding.Name,
                                binding.BoundKeyAction
                            )
                        );
                    }
                }
            }

            State.Write(
                "NewCustomKeyActionBindings",
                JsonConvert.SerializeObject(customKeyActionBindings)
            );
        }

        /// <summary>
        /// The cancel path in HotkeyManagerDialog calls only Close, so neither this DialogCanceled
        /// write nor the binding write happens there.
        /// </summary>
        public void CloseAndSave(List<KeyActionBindingGroup> groups) {
            State.Write("DialogCanceled", false);
            SaveNewCustomKeyActions(groups);
            this.Close();
        }
    }
}
