using System;
using System.Collections.Generic;
using System.Linq;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Helpers for dealing with draw style data mappings.
    /// </summary>
    public static class DrawStyleRoleHelpers
    {
        #region Nested Types

        /// <summary>
        /// Contains configurable options for controlling the draw style mapping behavior.
        /// </summary>
        public class DrawStyleMappingOptions
        {
            /// <summary>
            /// Gets or sets a value indicating whether or not to exclude color role mappings.
            /// </summary>
            public bool ExcludeColorRole { get; set; }

            /// <summary>
            /// Gets or sets a value indicating whether or not to exclude the secondary Y axis mappings.
            /// </summary>
            public bool ExcludeAdditionalYRoles { get; set; }

            /// <summary>
            /// Gets or sets a value indicating whether or not to only consider the draw style category's
            /// primary role for inclusion.
            /// </summary>
            public bool PrimaryRoleOnly { get; set; }

            /// <summary>
            /// Will either exclude all color role mappings (ie, AreaDrawStyleCategory.HiColor) or
            /// it will only include the specified draw style color role mapping (ie, AreaDrawStyleCategory.HiColor).
            /// </summary>
            public string SelectedColorRoleType
            {
                get
                {
                    return this._selectedColorRoleType;
                }

                set
                {
                    this._selectedColorRoleType = value;
                }
            }

            /// <summary>
            /// An empty default means no color role is selected, so every color role is skipped
            /// unless a role name equals the selected value.
            /// </summary>
            private string _selectedColorRoleType = string.Empty;

            /// <summary>
            /// Checks the specified role name to see if it matches the <see cref="SelectedColorRoleType"/>.
            /// </summary>
            /// <param name="roleName">Role name to check.</param>
            /// <returns>True if the <see cref="SelectedColorRoleType"/> matches the specified role name.</returns>
            public bool IsSelectedColorOption(string roleName)
            {
                // Ordinal, case-sensitive comparison; a null role name returns false.
                return this.SelectedColorRoleType.Equals(roleName, System.StringComparison.Ordinal);
            }
        }

        #endregion Nested Types

        #region Public Methods

        /// <summary>
        /// Attempts to match the draw style roles with data for the series and defining data source references. <paramref name="candidateData"/> specifies this search set of data sources.
        /// </summary>
        /// <param name="seriesBehavior">The series behavior to look up report reference ids with.</param>
        /// <param name="drawStyle">The draw style to get the mapping for.</param>
        /// <param name="candidateData">The candidate data sources to consider for draw style mappings.</param>
        /// <param name="options">The draw style mapping options.</param>
        /// <param name="roleToDataMapping">Contains the actual mapping of draw style roles to data on return (when this method returns <see langword="true"/>). To ensure consistency across implementations this underlying mapping will ALWAYS be a Dictionary.</param>
        /// <returns>A value indicating if all of the roles in the draw style have a mapping to a a data frequency according to frequency priorities and source priorities.</returns>
        public static bool TryGetDrawStyleMappings(SeriesBehavior seriesBehavior, IcsDrawStyle drawStyle, IEnumerable<ICS_Data> candidateData, DrawStyleMappingOptions options, out IDictionary<string, ICS_Data> roleToDataMapping)
        {
            Contract.Requires(seriesBehavior != null);
            Contract.Requires(drawStyle != null);
            Contract.Requires(candidateData != null);
            Contract.Requires(candidateData.All(item => item != null));

            // A new Dictionary is created even when the method fails, but the out value is set to
            // null before a false return.
            roleToDataMapping = new Dictionary<string, ICS_Data>();
            var drawStyleMapping = drawStyle.DrawStyleCategory.PrimaryRole;

            foreach (var data in candidateData)
            {
                DataSourceReference reference;
                string role;
                if (seriesBehavior.TryGetDataSourceReferenceFromId(data.GetDataSourceId(), out reference) &&
                    reference.DrawStyleRoles.TryGetValue(drawStyle.DrawStyleCategory.Type, out role))
                {
                    var onlyPrimaryRole = options.PrimaryRoleOnly;
                    // In primary-only mode the loop stops at the first candidate for the primary
                    // role, so later candidates are never examined.
                    if (role == drawStyleMapping && onlyPrimaryRole)
                    {
                        roleToDataMapping.Add(role, data);

                        // Don't allow a candidate to map to multiple roles, break out
                        break;
                    }

                    var isColorRole = DrawStyleCategoryHelper.IsColorRole(role);
                    var excludeColorRole = options.ExcludeColorRole;
                    var isSelectedColorOption = options.IsSelectedColorOption(role);
                    // A color role is kept only when color roles are not excluded and it equals
                    // the selected color role.
                    if (isColorRole && excludeColorRole || (isColorRole && !excludeColorRole && isSelectedColorOption == false))
                    {
                        continue;
                    }

                    // Any role that is not a label, color or primary role is treated as an
                    // additional Y role.
                    var isAdditionalRole = !(DrawStyleCategoryHelper.IsLabelRole(role) || isColorRole || role == drawStyleMapping);
                    if (options.ExcludeAdditionalYRoles && isAdditionalRole)
                    {
                        continue;
                    }

                    // Tick-frequency data is skipped unless its definition supports all-ticks
                    // mode.
                    if (data.Frequency.IsTickFrequency() && !data.GetAbsDefinition().SupportsAllTicksMode)
                    {
                        continue;
                    }

                    // The first candidate mapped to a role is kept; later candidates for the same
                    // role are skipped.
                    if (!roleToDataMapping.ContainsKey(role))
                    {
                        roleToDataMapping.Add(role, data);
                    }
                }
            }

            // Success needs only the primary role; other roles may be missing from the mapping.
            if (roleToDataMapping.ContainsKey(drawStyleMapping))
            {
                return true;
            }

            roleToDataMapping = null;
            return false;
        }

        /// <summary>
        /// Convenience method to get the data for the primary role of the specified <paramref name="drawStyle"/>.
        /// </summary>
        /// <param name="seriesBehavior">The series behavior to look up report reference ids with.</param>
        /// <param name="drawStyle">The draw style to get the primary data for.</param>
        /// <param name="candidateData">The candidate data sources.</param>
        /// <param name="primaryData">The primary data on return (when this method returns <see langword="true"/>).</param>
        /// <returns><see langword="true"/> if primary data could be determined, <see langword="false"/> otherwise.</returns>
        public static bool TryGetPrimaryDataForDrawStyle(SeriesBehavior seriesBehavior, IcsDrawStyle drawStyle, IEnumerable<ICS_Data> candidateData, out ICS_Data primaryData)
        {
            IDictionary<string, ICS_Data> mapping;
            // With PrimaryRoleOnly set, the lookup can still succeed through the general path when
            // the primary role is reached there.
            if (TryGetDrawStyleMappings(seriesBehavior, drawStyle, candidateData, new DrawStyleMappingOptions() { PrimaryRoleOnly = true }, out mapping) && 
                mapping.TryGetValue(drawStyle.DrawStyleCategory.PrimaryRole, out primaryData))
            {
                return true;
            }

            primaryData = null;
            return false;
        }

        #endregion //Public Methods
    }
}
