/*
 * Tells whether any data source behind a series declares a given color role for the draw style's
 * category.
 */
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.SeriesColorSettings {
	internal static class ColorSettingHelpers
	{
		public static bool RoleExists([NotNull] string roleName, [NotNull] ICS_Series series, [NotNull] IcsDrawStyle desiredDrawStyle) {
			Contract.Requires(null != series);
			Contract.Requires(null != roleName);
			// Null data entries are skipped, and each remaining entry is resolved to its data
			// source by id. The method returns true at the first source whose role for the
			// category type equals roleName, and false if none does, which includes an empty data
			// set.
			foreach (var data in series.DataGroup.DataSet.WhereNotNull()) {
				if (series.SeriesBehavior.TryGetDataSourceReferenceFromId(data.GetDataSourceId(), out var seriesDataSource)) {
					// The TryGetValue out parameter overwrites this initial value.
					var dataSourceDrawStyleRoleName = string.Empty;
					if (seriesDataSource.DrawStyleRoles.TryGetValue(desiredDrawStyle.DrawStyleCategory.Type, out dataSourceDrawStyleRoleName)
						&& dataSourceDrawStyleRoleName.Equals(roleName)) {
						return true;
					}
				}
			}
			return false;
		}
	}
}
