using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Interop.WelleDor;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Helper class that gives information about the draw style categories in tsChart.
	/// </summary>
	public static class DrawStyleCategoryHelper
	{
        /// <summary>
        /// Gets am enumeration of all categories known to this assembly.
        /// </summary>
        private static IEnumerable<IDrawStyleCategory> AllCategories
        {
            get
            {
                // Unknown is included here so its roles also count when testing label and color
                // roles.
                yield return LineDrawStyleCategory.Instance;
                yield return OpenHighLowCloseDrawStyleCategory.Instance;
                yield return HighLowCloseDrawStyleCategory.Instance;
                yield return UnknownDrawStyleCategory.Instance;
            }
        }

        /// <summary>
        /// Gets an enumeration of all categories known to this assembly minus the unknown category.
        /// </summary>
        private static IEnumerable<IDrawStyleCategory> AllCategoriesExceptUnknown
        {
            get
            {
                // Unknown is left out so a draw style supported by no real category falls through
                // to the unknown result.
                yield return LineDrawStyleCategory.Instance;
                yield return OpenHighLowCloseDrawStyleCategory.Instance;
                yield return HighLowCloseDrawStyleCategory.Instance;
            }
        }

		/// <summary>
		/// Determines if the specified role is a valid role for the the servers Categories.cfg file in labels section.
		/// The different draw styles have different properties, for example the Hi-Lo close draw style has three choices for labels,
		/// one for each role in the draw style, so this helper checks to see if it is a valid LABEL draw style role.
		/// </summary>
		/// <param name="role">The main role to test for inclusion in a valid label role.</param>
		/// <returns>True if the role passed in is a member of this category's Labels role else false.</returns>
		public static bool IsLabelRole(string role)
		{
            // Null, empty and whitespace roles are never label roles.
            if (string.IsNullOrWhiteSpace(role))
            {
                return false;
            }

            // Matching is ordinal and case-sensitive, unlike category type parsing below.
            return AllCategories.Any((drawStyleCategory) => drawStyleCategory.LabelRole.Equals(role, StringComparison.Ordinal));
		}

		/// <summary>
		/// Determines if the specified role is a valid role for the the servers Categories.cfg file in colors section.
		/// The different draw styles have different properties, for example the Hi-Lo close draw style has three colors for colors,
		/// one for each role in the draw style.  (NOTE:  TrueType DrawStyle has four but CLOSE means TRUE type, so it is actually
		/// the Hi-Lo Close draw style.)
		/// </summary>
		/// <param name="role">The main role to test for inclusion in a valid color role.</param>
		/// <returns>True if the role passed in is a member of one of this category's Color Roles else false.</returns>
		public static bool IsColorRole(this string role)
		{
            if (string.IsNullOrWhiteSpace(role))
            {
                return false;
            }

            // Any color role of any category, including unknown, counts.
            return AllCategories.Any((drawStyleCategory) =>
                                     DrawStyleCategoryExtensions.GetColorRoles(drawStyleCategory).Contains(role));
		}

		private static bool DoesCategorySupportDrawStyle(IDrawStyleCategory category, DrawStyle drawStyle)
		{
			return category.CompatibleFdsChartDrawStyles.Contains(drawStyle);
		}

        /// <summary>
        /// Attempts to determine the <see cref="IDrawStyleCategory"/> that a FDSChart <see cref="DrawStyle"/>
        /// belongs to. If a category is not found that supports the given <paramref name="drawStyle"/>, then
        /// the <see cref="UnknownDrawStyleCategory"/> is returned.
        /// </summary>
        /// <param name="drawStyle">The FDSChart draw style to find the draw style category for.</param>
        /// <returns>The first <see cref="IDrawStyleCategory"/> instance that claims to be compatible with the
        /// given <paramref name="drawStyle"/>. If one is not found, then <see cref="UnknownDrawStyleCategory"/>.</returns>
		public static IDrawStyleCategory GetDrawStyleCategoryFromFdsChartDrawStyle(DrawStyle drawStyle)
		{
            // The order sets precedence: when several categories support one draw style, the first
            // listed wins, line before open-high-low-close.
            foreach (var drawStyleCategory in AllCategoriesExceptUnknown)
            {
                if (DoesCategorySupportDrawStyle(drawStyleCategory, drawStyle))
                {
                    return drawStyleCategory;
                }
            }

            return UnknownDrawStyleCategory.Instance;
		}

        /// <summary>
        /// Helper method that converts a string that maps to a <see cref="IDrawStyleCategory.Type"/> to
        /// an <see cref="IDrawStyleCategory"/> instance.
        /// </summary>
        /// <param name="drawStyleCategoryType">The drawStyleCategory type name to get the category for.</param>
        /// <param name="category">Will contain the IDrawStyleCategory instance if a known matching one is found otherwise it will be null.</param>
        /// <returns>Returns true if the drawStyleCategoryType parameter matches a know IDrawStyleCategory type name and sets it to the
        /// category argument else returns false and sets the category argument to null.</returns>
        public static bool TryParseDrawStyleCategory(string drawStyleCategoryType, out IDrawStyleCategory category)
        {
            // Type names are compared ignoring case, so "Line" and "LINE" map to the same
            // category.
            Contract.Requires(drawStyleCategoryType != null);

            bool retVal;

            if (OpenHighLowCloseDrawStyleCategory.Instance.Type.Equals(drawStyleCategoryType, StringComparison.OrdinalIgnoreCase))
            {
                category = OpenHighLowCloseDrawStyleCategory.Instance;
                retVal = true;
            }
            else if (HighLowCloseDrawStyleCategory.Instance.Type.Equals(drawStyleCategoryType, StringComparison.OrdinalIgnoreCase))
            {
                category = HighLowCloseDrawStyleCategory.Instance;
                retVal = true;
            }
            else if (LineDrawStyleCategory.Instance.Type.Equals(drawStyleCategoryType, StringComparison.OrdinalIgnoreCase))
            {
                category = LineDrawStyleCategory.Instance;
                retVal = true;
            }
            else if (UnknownDrawStyleCategory.Instance.Type.Equals(drawStyleCategoryType, StringComparison.OrdinalIgnoreCase))
            {
                category = UnknownDrawStyleCategory.Instance;
                retVal = true;
            }
            else
            {
                category = null;
                retVal = false;
            }

            return retVal;
        }
	}
}
