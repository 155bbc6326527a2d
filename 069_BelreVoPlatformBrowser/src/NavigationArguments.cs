/*
 * Checks and unpacks an argument array of one to three items from script: a required name string,
 * an optional state object, and an optional ForceSearch flag. Any count outside that range, or any
 * item of the wrong type, throws ArgumentException. Missing optional items leave State null and
 * ForceSearch false.
 */
using BelreVo.Interop.Browser;
using System;

namespace BelreVo.Platform.Browser {
    public class NavigationArguments {
        public string Name { get; private set; }
        public object[,] State { get; private set; }
        public bool ForceSearch { get; private set; }

        public NavigationArguments(Array arguments) {
            if (arguments.Length > 3 || arguments.Length == 0) {
                throw new ArgumentException("The correct number of arguments were not supplied");
            }

            GetName(arguments);
            GetStateOrDefault(arguments);
            GetForceSearchOrDefault(arguments);
        }

        private void GetName(Array arguments) {
            // Using `as string` means both a null and a non-string first item fail the check
            // below.
            Name = arguments.GetValue(0) as string;
            if (Name == null) {
                throw new ArgumentException("Component name was not provided");
            }
        }

        private void GetStateOrDefault(Array arguments) {
            State = null;
            if (arguments.Length > 1) { 
                // For example, ["home"] leaves State null. ["home", obj] converts obj into rows of
                // values, and a second item that is not a script object throws.
                var state = arguments.GetValue(1) as IJavaScriptObject;
                if (state == null) {
                    throw new ArgumentException("Navigation State must be an Object");
                }

                State = state.ToArrayOfArrays();
            }
        }
        
        private void GetForceSearchOrDefault(Array arguments) {
            ForceSearch = false;
            if (arguments.Length > 2) { 
                object third_argument = arguments.GetValue(2);
                // Only a boxed bool is accepted, so null, "true" or 1 all throw.
                if (!(third_argument is bool)) {
                    throw new ArgumentException("ForceSearch must be a bool");
                }

                ForceSearch = (bool)third_argument;
            }
        }
    }
}
