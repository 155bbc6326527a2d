/*
 * Describes one hotkey as a key name plus a list of modifier names, which Json.NET fills from the
 * "key" and "modifiers" tags. The UsesCtrl, UsesAlt and UsesShift flags read that list and drive
 * both the display text and equality. The modifier list itself is never compared directly. A
 * missing key is held as null, which displays as "Not Defined".
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;

namespace HotkeyManager.Models
{
    /// <summary>    
    /// A container for keyboard actions.
    /// Fields and anything <see cref="JsonProperty"/>-related below are bound to their respective
    /// tag defined in the HotkeyProfiles.json file.
    /// More on JSON.Net: https://www.newtonsoft.com/json
    /// </summary>
    public class KeyAction
    {
        //preset keyActions
        public static readonly KeyAction UNDEFINED = new KeyAction();

        [JsonProperty( PropertyName = "key" )]
        public string Key { get; set; }

        [JsonProperty( PropertyName = "modifiers" )]
        public List<string> Modifiers { get; set; }

        public bool UsesAlt
        {
            get
            {
                // A null list can arrive through the second constructor, so it counts as "no
                // modifiers" rather than throwing.
                if ( Modifiers == null )
                {
                    return false;
                }

                // Matching ignores case, so "alt", "Alt" and "ALT" all set the flag; unknown names
                // are never reported by any flag.
                return Modifiers.Contains( "ALT", StringComparer.OrdinalIgnoreCase );
            }
        }

        public bool UsesCtrl
        {
            get
            {
                if ( Modifiers == null )
                {
                    return false;
                }

                return Modifiers.Contains( "CTRL", StringComparer.OrdinalIgnoreCase );
            }
        }

        public bool UsesShift
        {
            get
            {
                if ( Modifiers == null )
                {
                    return false;
                }

                return Modifiers.Contains( "SHIFT", StringComparer.OrdinalIgnoreCase );
            }
        }

        public KeyAction()
        {
            Key = null;
            Modifiers = new List<string>();
        }

        public KeyAction( string key, List<string> modifiers )
        {
            // Both null and "" end up as a null Key, so ToString shows "Not Defined" for either.
            if ( key == null || key.Length == 0 )
            {
                Key = UNDEFINED.Key; //if empty key, set to NONE
            }
            else
            {
                Key = (string) key.Clone();
            }

            // The caller's list is stored as given, and it may be null.
            Modifiers = modifiers;
        }

        public override string ToString()
        {
            if ( Key == null )
            {
                return "Not Defined";
            }

            // Prefixes come out in a fixed CTRL, ALT, SHIFT order whatever the list order. For
            // example, Key "S" with ["shift","ctrl"] gives "CTRL+SHIFT+S".
            var signature = "";
            if ( UsesCtrl )
            {
                signature += "CTRL+";
            }

            if ( UsesAlt )
            {
                signature += "ALT+";
            }

            if ( UsesShift )
            {
                signature += "SHIFT+";
            }

            return signature + Key;
        }

        public static bool Equals(KeyAction lhs, KeyAction rhs)
        {
            if ( lhs == null || rhs == null )
            {
                return (object) lhs == (object) rhs; //if both nulls equal, if one null not equal
            }

            // The key name is compared case-sensitively, unlike the modifiers. Modifiers count
            // only through the three flags, so ["ctrl","ctrl"] equals ["CTRL"].
            var keyComparison = String.Equals( lhs.Key, rhs.Key );
            var altComparison = lhs.UsesAlt == rhs.UsesAlt;
            var ctrlComparison = lhs.UsesCtrl == rhs.UsesCtrl;
            var shiftComparison = lhs.UsesShift == rhs.UsesShift;

            return keyComparison && altComparison && ctrlComparison && shiftComparison;
        }

        public override bool Equals( object rhs )
        {
            return Equals( this, rhs as KeyAction );
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
