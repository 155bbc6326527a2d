// Interop assembly of the program's native reference manager, written from its callers (059's
// ReferenceManager wrapper): the named references (a name, a value and a description) that formulas
// and ActiveGraphs use in place of a value.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.apwReferenceManager
{
    [ComVisible(true), Guid("2C6B8E14-93D7-4F0A-B5E1-7A42D9C3F861"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IRefManager
    {
        void AddReference(string refName, string refValue, string refDescription);
        void ModifyReference(string refName, string refValue, string refDescription);
        void DeleteReference(string refName);
        string GetRefValue(string refName);
        string GetRefDescription(string refName);
        Array GetAllRefNamesAndValues();
        Array GetAllRefNamesAndResolvedValues();
    }

    /// <summary>
    /// The process's references, shared by every instance as the native manager is. Names are
    /// compared without regard to case and kept in the order they were added.
    /// </summary>
    [ComVisible(true), Guid("8F1D3A62-5C0B-4E97-A3D4-61B2E8F0C57A"), ProgId("apwReferenceManager.RefManager"), ClassInterface(ClassInterfaceType.None)]
    public class RefManagerClass : IRefManager, apw.ReferenceManager.IReferenceManager
    {
        private sealed class Reference
        {
            public string Name;
            public string Value;
            public string Description;
        }

        private static readonly List<Reference> References = new List<Reference>();
        private static readonly object Sync = new object();

        private static Reference Find(string refName)
        {
            return References.Find(r => string.Equals(r.Name, refName, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Adds a reference; a name that is already there throws.
        /// </summary>
        public void AddReference(string refName, string refValue, string refDescription)
        {
            if (string.IsNullOrEmpty(refName))
                throw new ArgumentException("A reference needs a name.", nameof(refName));
            lock (Sync)
            {
                if (Find(refName) != null)
                    throw new ArgumentException("A reference named " + refName + " already exists.", nameof(refName));
                References.Add(new Reference { Name = refName, Value = refValue ?? string.Empty, Description = refDescription ?? string.Empty });
            }
        }

        /// <summary>
        /// Changes a reference's value and description; a name that is not there throws.
        /// </summary>
        public void ModifyReference(string refName, string refValue, string refDescription)
        {
            lock (Sync)
            {
                var reference = Find(refName) ?? throw new ArgumentException("No reference is named " + refName + ".", nameof(refName));
                reference.Value = refValue ?? string.Empty;
                reference.Description = refDescription ?? string.Empty;
            }
        }

        public void DeleteReference(string refName)
        {
            lock (Sync)
            {
                References.RemoveAll(r => string.Equals(r.Name, refName, StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>
        /// The value, or an empty string for a name that is not there.
        /// </summary>
        public string GetRefValue(string refName)
        {
            lock (Sync)
            {
                return Find(refName)?.Value ?? string.Empty;
            }
        }

        public string GetRefDescription(string refName)
        {
            lock (Sync)
            {
                return Find(refName)?.Description ?? string.Empty;
            }
        }

        /// <summary>
        /// Names and values as one flat array: name, value, name, value...
        /// </summary>
        public Array GetAllRefNamesAndValues()
        {
            lock (Sync)
            {
                var all = new string[References.Count * 2];
                for (int i = 0; i < References.Count; i++)
                {
                    all[2 * i] = References[i].Name;
                    all[2 * i + 1] = References[i].Value;
                }
                return all;
            }
        }

        /// <summary>
        /// As GetAllRefNamesAndValues, with a value that names another reference replaced by that
        /// reference's value, followed until a value names none (or a name comes round again).
        /// </summary>
        public Array GetAllRefNamesAndResolvedValues()
        {
            lock (Sync)
            {
                var all = new string[References.Count * 2];
                for (int i = 0; i < References.Count; i++)
                {
                    all[2 * i] = References[i].Name;
                    all[2 * i + 1] = Resolve(References[i]);
                }
                return all;
            }
        }

        /// <summary>
        /// Names, values and descriptions as one flat array: name, value, description, name...
        /// </summary>
        public Array GetAll()
        {
            return All(r => r.Value);
        }

        /// <summary>
        /// As GetAll, with each value resolved as GetAllRefNamesAndResolvedValues resolves it.
        /// </summary>
        public Array GetAllAndResolveRefValue()
        {
            return All(Resolve);
        }

        private static string[] All(Func<Reference, string> value)
        {
            lock (Sync)
            {
                var all = new string[References.Count * 3];
                for (int i = 0; i < References.Count; i++)
                {
                    all[3 * i] = References[i].Name;
                    all[3 * i + 1] = value(References[i]);
                    all[3 * i + 2] = References[i].Description;
                }
                return all;
            }
        }

        private static string Resolve(Reference reference)
        {
            var seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { reference.Name };
            var value = reference.Value;
            Reference next;
            while ((next = Find(value)) != null && seen.Add(next.Name))
            {
                value = next.Value;
            }
            return value;
        }
    }
}

namespace BelreVo.Interop.apw.ReferenceManager
{
    /// <summary>
    /// The reference manager as the charting application's COI component (072) reads it: each
    /// reference as a triple of name, value and description.
    /// </summary>
    [ComVisible(true), Guid("29107E1C-0596-4432-843A-8969B683EA49"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IReferenceManager
    {
        Array GetAll();
        Array GetAllAndResolveRefValue();
    }
}
