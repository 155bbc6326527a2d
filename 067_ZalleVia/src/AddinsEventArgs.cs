/*
 * Event payload holding a sequence of add-in names, stored as the same reference it was given.
 */
using System;
using System.Collections.Generic;

namespace ZalleVia
{
    public class AddinsEventArgs : EventArgs
    {
        public IEnumerable<string> Addins { get; set; }

        public AddinsEventArgs(IEnumerable<string> addins)
        {
            Addins = addins;
        }
    }
}
