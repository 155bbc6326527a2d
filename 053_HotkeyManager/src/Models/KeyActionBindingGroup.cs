/*
 * Groups bindings under a name and looks one up by its Name.
 */
using System.Collections.ObjectModel;

namespace HotkeyManager.Models
{
    public class KeyActionBindingGroup
    {
        public string GroupName { get; set; }
        public ObservableCollection<KeyActionBinding> Bindings { get; set; }

        public KeyActionBinding Find( string bindingName )
        {
            // The search is linear and returns the first exact, case-sensitive match, or null when
            // none matches. Bindings must be set before this is called.
            foreach ( var binding in Bindings )
            {
                if ( binding.Name == bindingName )
                {
                    return binding;
                }
            }

            return null;
        }
    }
}
