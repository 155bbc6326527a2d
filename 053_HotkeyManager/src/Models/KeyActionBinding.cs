/*
 * Pairs a named, described command with its hotkey. The JSON "key" and "modifiers" tags supply a
 * default, and the user can override it with a custom KeyAction. Reads of BoundKeyAction return
 * the custom action when one is set, and otherwise build the default. Changes are announced
 * through PropertyChanged under the name "BoundKeyAction".
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using Newtonsoft.Json;

namespace HotkeyManager.Models
{
    /// <summary>
    /// Each keyActionBinding has a set of key actions that will give that binding the function to trigger a command. 
    /// Fields and anything with <see cref="JsonProperty"/> attributes are bound to those described
    /// in the HotkeyProfiles.JSON file.    
    /// </summary>
    public class KeyActionBinding : INotifyPropertyChanged
    {
        /// <summary>
        /// Null means no override, so the JSON default applies.
        /// </summary>
        private KeyAction _customKeyAction;

        public event PropertyChangedEventHandler PropertyChanged; 
        /// <summary>
        /// When nothing is subscribed, PropertyChanged is null and no event is raised.
        /// </summary>
        private void NotifyPropertyChanged( string propertyName )
        {
            if ( PropertyChanged != null )
            {
                PropertyChanged( this, new PropertyChangedEventArgs( propertyName ) );
            }
        }

        [JsonProperty( PropertyName = "description" )]
        public string BindingDescription { get; set; }

        [JsonProperty( PropertyName = "name" )]
        public string Name { get; set; }

        /// <summary>
        /// These are write-only to outside code: JSON sets them, and only GetDefaultKeyAction reads
        /// them.
        /// </summary>
        [JsonProperty( PropertyName = "key" )]
        public string DefaultKey { private get; set; }

        [JsonProperty( PropertyName = "modifiers" )]
        public List<string> DefaultModifiers { private get; set; }

        private KeyAction GetDefaultKeyAction()
        {
            // A new instance is built on each call, so two reads of the default are equal by value
            // but not the same object.
            return new KeyAction( DefaultKey, DefaultModifiers );
        }

        /// <summary>
        /// Matches the PropertyChangedEventHandler signature, so any notifier it is attached to is
        /// reported as a change of BoundKeyAction.
        /// </summary>
        public void OnBoundKeyActionChildPropertyModified(object sender, PropertyChangedEventArgs e)
        {
            NotifyPropertyChanged( "BoundKeyAction" );
        }

        public KeyAction BoundKeyAction
        {
            get
            {
                if ( IsBoundToCustomKeyAction() )
                {
                    return _customKeyAction;
                }
                return GetDefaultKeyAction();
            }

            set
            {
                // Assigning null drops the override, and the next read returns the default. The
                // event fires on every assignment, even when the value is unchanged.
                _customKeyAction = value;
                NotifyPropertyChanged( "BoundKeyAction" );
            }
        }

        public void ResetBoundKeyActionToDefault()
        {
            BoundKeyAction = null;
        }

        public bool IsBoundToCustomKeyAction()
        {
            return _customKeyAction != null;
        }

        public static bool Equals( KeyActionBinding lhs, KeyActionBinding rhs )
        {
            if ( lhs == null || rhs == null )
            {
                return (object) lhs == (object) rhs; //if both nulls equal, if one null not equal
            }

            // Bindings are compared by name, description and effective key action. The key action
            // is the custom one if set, so a custom action equal to the default compares the same
            // as having none.
            var nameComparison = String.Equals( lhs.Name, rhs.Name );
            var descriptionComparison = String.Equals( lhs.BindingDescription, rhs.BindingDescription );
            var keyActionComparison = KeyAction.Equals( lhs.BoundKeyAction, rhs.BoundKeyAction );

            return keyActionComparison && descriptionComparison && nameComparison;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public override bool Equals( object rhs )
        {
            return Equals( this, rhs as KeyActionBinding );
        }
    }
}
