/*
 * Declares async loading of three label sets as chart property definitions, BelreVo, series and
 * user, and saving user labels passed as one string.
 */
#region

using System.Collections.Generic;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

#endregion

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public interface ILabelService
    {
        /// <summary>
        /// Async BelreVo Labels
        /// </summary>
        Task<IEnumerable<FdsChartPropertyDefinition>> FetchBelreVoLabelsAsync();

        Task<IEnumerable<FdsChartPropertyDefinition>> FetchSeriesLabelsAsync();

        Task<IList<FdsChartPropertyDefinition>> FetchUserLabelsAsync();

        Task SaveUserLabelsAsync(string labels);
    }
}
