using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;

namespace BelreVo.OiRemote.PrimitiveHandlers.Helpers
{
    /// <summary>
    /// Walks the query tree produced by <c>NodeSetFactory.BuildTree</c> and collects the full
    /// dot-bracket paths of any properties the library does not recognise.
    /// For example, a nested unknown at tree depth three produces <c>"heading.font.weight"</c>.
    /// Returns an empty list when the tree is null or no unknowns exist at any depth.
    /// </summary>
    internal static class OfficeExtractorQueryValidator
    {
        /// <summary>
        /// Filters unexpected properties at any tree depth of a query.
        /// For example, a nested unknown at tree depth three produces <c>"heading.font.weight"</c>
        /// </summary>
        /// <param name="root">The root of the built query tree, or null.</param>
        /// <returns>
        /// A read-only list of dot-bracket paths (e.g. <c>"heading.f1"</c>) to any
        /// unrecognised properties found anywhere in the tree.
        /// </returns>
        public static IReadOnlyList<string> Validate(IQueryNode? root)
        {
            // A null root is treated as an empty query and gives an empty list rather than an
            // error.
            if (root is null)
                return Array.Empty<string>();

            var unknownsPath = new List<string>();
            WalkNode(root, "", unknownsPath);
            return unknownsPath;
        }

        // Recursively walks a node and all its children.
        private static void WalkNode(
            IQueryNode node,
            string path,
            List<string> results)
        {
            // Unknown keys at this node are reported with the path of the node itself as prefix.
            // At the root the key is used on its own, so there is no leading dot.
            if (node.UnknownProperties != null)
            {
                var keyPaths = node.UnknownProperties.Keys.Select(key => path.Length == 0 ? key : $"{path}.{key}");
                results.AddRange(keyPaths);
            }

            // Recursion goes as deep as the query tree does. Child names build up the path, for
            // example "heading" then "heading.font".
            foreach (var (propName, child) in node.GetChildren())
            {
                var childPath = path.Length == 0 ? propName : $"{path}.{propName}";
                WalkNode(child, childPath, results);
            }
        }
    }
}
