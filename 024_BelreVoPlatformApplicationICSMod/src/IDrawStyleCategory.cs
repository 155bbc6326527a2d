/*
 * Provides a base for draw style categories with value equality, plus extension methods that lay
 * out a series' children list in the order the chart expects. GetChildrenForDrawStyleInOrder
 * reduces each role's data, whether ICS_Data or DataProxy, to its X and Y names. It then fills a
 * fixed-size list: X and Y from the category's primary role, then an optional label and a single
 * color child. GetColorRoles supplies the role names used by both equality and color selection.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDor;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Derived classes supply dimensions, type, roles, primary role and compatible chart draw
    /// styles. The additional role names are fixed here, so all subclasses share them.
    /// </summary>
    public abstract class DrawStyleCategoryBase : IDrawStyleCategory, IEquatable<IDrawStyleCategory>
    {
        private const string InternalAbsoluteColorRole = "AbsoluteColor";

        private const string InternalLabelRole = "Label";

        private const string InternalColorRole = "Color";

        public abstract int YDimensions { get; }

        public abstract string Type { get; }

        public abstract ISet<string> Roles { get; }

        public abstract string PrimaryRole { get; }

        public abstract ISet<DrawStyle> CompatibleFdsChartDrawStyles { get; }

        public bool Equals(IDrawStyleCategory other)
        {
            if (null == other)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            // Categories of different runtime types are never equal, even with identical members,
            // which keeps the type-only hash in GetHashCode consistent.
            if (GetType() != other.GetType())
                return false;

            // Sets are compared with SetEquals, so order does not matter; strings compare
            // ordinally, which is case-sensitive.
            return CompatibleFdsChartDrawStyles.SetEquals(other.CompatibleFdsChartDrawStyles)
                   && PrimaryRole.Equals(other.PrimaryRole, StringComparison.Ordinal)
                   && Roles.SetEquals(other.Roles)
                   && Type.Equals(other.Type, StringComparison.Ordinal)
                   && YDimensions == other.YDimensions
                   && this.GetColorRoles().SetEquals(other.GetColorRoles())
                   && LabelRole.Equals(other.LabelRole, StringComparison.Ordinal);
        }

        #region Possible Additional Roles

        public string LabelRole => InternalLabelRole;

        public string ColorRole => InternalColorRole;

        public string AbsoluteColorRole => InternalAbsoluteColorRole;

        public string AlternatingDaysColorRole => "AlternatingDaysColor";

        public string OffHourColorRole => "OffHourColor";

        public string ActualEstimatesColorRole => "ActualEstimatesColor";

        #endregion

        #region object methods

        public override int GetHashCode()
        {
            // Hashing by runtime type alone puts all instances of one subclass in the same bucket.
            // This is still valid because Equals requires the same type.
            return GetType().GetHashCode();
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return Type;
        }

        #endregion
    }

    public static class DrawStyleCategoryExtensions
    {
        #region Inner Class

        /// <summary>
        /// Holds only the X and Y object names, so the layout logic needs one implementation for
        /// both ICS_Data and DataProxy maps.
        /// </summary>
        private class AlvatecChartObjectNamePair
        {
            private readonly string _xName;

            private readonly string _yName;

            public string XName => _xName;

            public string YName => _yName;

            private AlvatecChartObjectNamePair(string xName, string yName)
            {
                Contract.Requires(xName != null);
                Contract.Requires(yName != null);

                _xName = xName;
                _yName = yName;
            }

            public static AlvatecChartObjectNamePair Create(ICS_Data data)
            {
                Contract.Requires(data != null);
                AlvatecChartObjectNamePair pair = new AlvatecChartObjectNamePair(data.X.Name, data.Y.Name);
                return pair;
            }

            public static AlvatecChartObjectNamePair Create(DataProxy data)
            {
                Contract.Requires(data != null);
                AlvatecChartObjectNamePair pair = new AlvatecChartObjectNamePair(data.X.Name, data.Y.Name);
                return pair;
            }
        }

        #endregion

        public static IList<string> GetChildrenForDrawStyleInOrder(this IDrawStyleCategory @this, IDictionary<string, ICS_Data> roleToDataMap)
        {
            // The map is copied into a new dictionary of name pairs, leaving the caller's map
            // untouched.
            return GetChildrenForDrawStyleInOrderImpl(@this, roleToDataMap.ToDictionary(kvp => kvp.Key, kvp => AlvatecChartObjectNamePair.Create(kvp.Value)));
        }

        public static IList<string> GetChildrenForDrawStyleInOrder(this IDrawStyleCategory @this, IDictionary<string, DataProxy> roleToDataMap)
        {
            return GetChildrenForDrawStyleInOrderImpl(@this, roleToDataMap.ToDictionary(kvp => kvp.Key, kvp => AlvatecChartObjectNamePair.Create(kvp.Value)));
        }

        public static ISet<string> GetColorRoles(this IDrawStyleCategory @this)
        {
            // The set ignores case, so role names that differ only in case count as one. Its
            // enumeration order decides which color role is tried first below.
            return new HashSet<string>(StringComparer.OrdinalIgnoreCase) {@this.ColorRole, @this.AbsoluteColorRole, @this.ActualEstimatesColorRole, @this.AlternatingDaysColorRole, @this.OffHourColorRole};
        }

        #region Helper Functions

        /// <summary>
        ///     Generates a list of strings representing children in the order required for a particular DrawStyle
        ///     (a particular IDrawStyleCategory). Will fill in at most the desired number of dimensions,
        ///     depending on what data and color objects are available.
        /// </summary>
        /// <param name="this">The DrawStyleCategory to build the list for</param>
        /// <param name="roleToDataMap">Data to use to choose the children from. Will be read-only.</param>
        private static IList<string> GetChildrenForDrawStyleInOrderImpl(this IDrawStyleCategory @this, IDictionary<string, AlvatecChartObjectNamePair> roleToDataMap)
        {
            Contract.Requires(@this != null);
            Contract.Requires(roleToDataMap != null);
            // The list starts at the chart's fixed children size, filled with empty strings so
            // unused slots are empty rather than null.
            IList<string> listOfChildren = GenerateListOfEmptyStrings(FdsChartConstants.SizeOfSeriesChildrenArray);

            // The primary role must be in the map; otherwise the dictionary indexer throws
            // KeyNotFoundException.
            AlvatecChartObjectNamePair primaryData = roleToDataMap[@this.PrimaryRole];
            listOfChildren[FdsChartConstants.IndexOfSeriesXDimension] = primaryData.XName;
            listOfChildren[FdsChartConstants.IndexOfSeriesYDimension] = primaryData.YName;

            AddLabelAndColorDataToList(roleToDataMap, @this, listOfChildren);

            IList<string> childList = listOfChildren;

            return childList;
        }

        private static void ExpandListIfNecesary<T>(int index, IList<T> listToExpand)
        {
            // Pads with default(T), which is null for strings, until index is a valid position;
            // for example, Count 4 and index 5 adds two items. A list that is already long enough
            // is left alone.
            for (int i = listToExpand.Count; i <= index; i++)
            {
                listToExpand.Add((default(T)));
            }
        }

        private static IList<string> GenerateListOfEmptyStrings(int capacity)
        {
            return Enumerable.Repeat(string.Empty, capacity).ToList();
        }

        private static void AddLabelAndColorDataToList(IDictionary<string, AlvatecChartObjectNamePair> roleToDataMap, IDrawStyleCategory drawStyleCategory, IList<string> listOfChildren)
        {
            AlvatecChartObjectNamePair labelData;
            // The label child takes the Y name of the label role's data. With no label role in the
            // map, the slot keeps its earlier value.
            if (roleToDataMap.TryGetValue(drawStyleCategory.LabelRole, out labelData))
            {
                ExpandListIfNecesary(FdsChartConstants.IndexOfSeriesLabelChild, listOfChildren);
                listOfChildren[FdsChartConstants.IndexOfSeriesLabelChild] = labelData.YName;
            }

            foreach (string colorRole in drawStyleCategory.GetColorRoles())
            {
                AlvatecChartObjectNamePair colorData;
                if (roleToDataMap.TryGetValue(colorRole, out colorData))
                {
                    ExpandListIfNecesary(FdsChartConstants.IndexOfSeriesColorChild, listOfChildren);
                    listOfChildren[FdsChartConstants.IndexOfSeriesColorChild] = colorData.YName;
                    // Only one color child is written: the first color role, in set order, that
                    // has data wins, and the loop stops.
                    break;
                }
            }
        }

        #endregion
    }
}
