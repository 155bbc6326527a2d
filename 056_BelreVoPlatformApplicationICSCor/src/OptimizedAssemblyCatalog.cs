using System;
using System.Collections.Generic;
using System.ComponentModel.Composition.Hosting;
using System.ComponentModel.Composition.Primitives;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Reflection;

using log4net;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Provides an optimized mechanism for creating a set of parts from an assembly.
    /// </summary>
    /// <remarks>
    /// If an embedded resource named "MGen_TypeCatalog.txt" is found in the assembly
    /// stating each type name seperated by a newline, a TypeCatalog will be constructed
    /// instead of an AssemblyCatalog.  This avoids IL type resolution that we don't 
    /// need which is very slow for a large assembly.
    /// </remarks>
    public class OptimizedAssemblyCatalog : ComposablePartCatalog
    {
        /// <summary>
        /// Name of the resource companioning this ComposablePartCatalog within its assembly
        /// </summary>
        private const string ResourceName = "MGen_TypeCatalog.txt";

        /// <summary>
        /// Log for this class
        /// </summary>
        private static readonly ILog Log = LogManager.GetLogger(typeof(OptimizedAssemblyCatalog));

        /// <summary>
        /// inner catalog that is generated from the specified Assembly
        /// </summary>
        private readonly ComposablePartCatalog _innerCatalog;

        /// <summary>
        /// ComposablePartDefinition objects this catalog will supply
        /// </summary>
        public override IQueryable<ComposablePartDefinition> Parts
        {
            // Every query is forwarded, so this catalog has no parts of its own beyond the inner
            // one chosen at construction.
            get { return _innerCatalog.Parts; }
        }

        /// <summary>
        /// CTor
        /// </summary>
        /// <param name="assembly">assembly to create the catalog/discover definitions from</param>
        public OptimizedAssemblyCatalog(Assembly assembly)
        {
            Contract.Requires(assembly != null);

            Log.InfoFormat("Creating an optimized assembly catalog for '{0}'", assembly.FullName);

            var typeNames = new List<string>();
            // Either branch assigns _innerCatalog, so Parts never sees a null inner catalog.
            if (TryReadTypeNames(assembly, typeNames))
            {
                Log.InfoFormat("Optimized export data for '{0}' found; creating a catalog of {1} types", assembly.FullName, typeNames.Count);
                // Blank lines in the resource are skipped; if GetType returns null for a listed name
                // the assembly does not contain, the default catalog is used instead.
                var typesToCatalog = typeNames.Where(n => !string.IsNullOrWhiteSpace(n)).Select(n => assembly.GetType(n)).ToArray();
                _innerCatalog = typesToCatalog.Any(t => t == null)
                    ? (ComposablePartCatalog)new AssemblyCatalog(assembly)
                    : new TypeCatalog(typesToCatalog);
            }
            else
            {
                Log.InfoFormat("Optimized export data for '{0}' not found; falling back to default catalog", assembly.FullName);
                _innerCatalog = new AssemblyCatalog(assembly);
            }
        }

        /// <summary>
        /// Load the list of types to load as exported classes
        /// </summary>
        /// <param name="assembly">name of the assembly that contains the file containing type name(s)</param>
        /// <param name="typeNames">output param containing the type name(s) that are exported</param>
        /// <returns>true if the file was read successfully</returns>
        private bool TryReadTypeNames(Assembly assembly, List<string> typeNames)
        {
            // This call sits outside the try, so an exception from it propagates to the
            // constructor rather than triggering the fallback.
            string[] resourceNames = assembly.GetManifestResourceNames();
            try
            {
                // The name must match exactly, with no namespace prefix, for the type list to be
                // used.
                if (resourceNames.Contains(OptimizedAssemblyCatalog.ResourceName))
                {
                    using (var stream = assembly.GetManifestResourceStream(OptimizedAssemblyCatalog.ResourceName))
                    using (var reader = new StreamReader(stream))
                    {
                        string typeName = null;
                        while ((typeName = reader.ReadLine()) != null)
                        {
                            typeNames.Add(typeName);
                        }
                    }

                    // An empty resource still returns true, giving a TypeCatalog with no types
                    // instead of falling back.
                    return true;
                }
            }
            catch (Exception e)
            {
                // A read failure is logged and treated like a missing resource, so the constructor
                // falls back to AssemblyCatalog; names read before the failure stay in the list.
                Log.Error("Failed to read MGen resource stream", e);
            }

            return false;
        }
    }
}
