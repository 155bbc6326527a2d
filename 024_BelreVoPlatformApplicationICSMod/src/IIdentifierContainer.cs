/*
 * Event argument types that report changes to a set of string identifiers. One type carries the
 * identifiers added and removed, another carries the old and new active sets, and a third bundles
 * one of each so both changes can be raised together. The first two copy the incoming sequences
 * into lists when they are built.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model
{
    internal class IdentifiersChangedEventArgs : EventArgs
    {
        public IEnumerable<string> IdentifiersAdded { get; private set; }

        public IEnumerable<string> IdentifiersRemoved { get; private set; }

        public IdentifiersChangedEventArgs(IEnumerable<string> idsAdded, IEnumerable<string> idsRemoved)
        {
            // Both sequences are copied into new lists, so later changes to the caller's
            // collections do not alter these arguments; a null sequence throws
            // ArgumentNullException here.
            IdentifiersAdded = new List<string>(idsAdded);
            IdentifiersRemoved = new List<string>(idsRemoved);
        }
    }

    internal class ActiveIdentifiersChangedEventArgs : EventArgs
    {
        public IEnumerable<string> OldActiveIdentifiers { get; private set; }

        public IEnumerable<string> NewActiveIdentifiers { get; private set; }

        public ActiveIdentifiersChangedEventArgs(IEnumerable<string> oldIds, IEnumerable<string> newIds)
        {
            // ToList takes the same kind of snapshot as the constructor above, so a lazy query is
            // evaluated once, at construction.
            OldActiveIdentifiers = oldIds.ToList();
            NewActiveIdentifiers = newIds.ToList();
        }
    }

    internal class IdentifiersStateChangedEventArgs : EventArgs
    {
        public IdentifiersChangedEventArgs IdentifiersChangedArgs { get; private set; }
       
        public ActiveIdentifiersChangedEventArgs ActiveIdentifiersChangedArgs { get; private set; }

        /// <summary>
        /// Both argument objects are stored as given, with no copy and no null check.
        /// </summary>
        public IdentifiersStateChangedEventArgs(IdentifiersChangedEventArgs idsChangedArgs, ActiveIdentifiersChangedEventArgs activeIdsChangedArgs)
        {
            IdentifiersChangedArgs = idsChangedArgs;
            ActiveIdentifiersChangedArgs = activeIdsChangedArgs;
        }
    }
}
