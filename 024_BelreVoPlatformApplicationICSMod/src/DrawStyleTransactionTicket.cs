using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// This class provides a draw style transaction.
    /// </summary>
    public sealed class DrawStyleTransactionTicket
    {
        #region Private

        /// <summary>
        /// The internal draw style to role to data mapping.
        /// </summary>
        private readonly IDictionary<string, ICS_Data> _roleToDataMap;

        #endregion //Private

        #region Public

        /// <summary>
        /// Gets the draw style applied to this transaction.
        /// </summary>
        public IcsDrawStyle DrawStyle { get; private set; }

        /// <summary>
        /// Gets the data sources to with the transaction.
        /// </summary>
        public IEnumerable<ICS_Data> DataSources { get; private set; }

        /// <summary>
        /// Gets the role to data mapping.
        /// </summary>
        public IDictionary<string, ICS_Data> RoleToDataMap
        {
            // Callers get a new dictionary each time, so changes they make do not reach the
            // ticket's map.
            get
            {
                // Provide a copy to be safe.
                return new Dictionary<string, ICS_Data>(this._roleToDataMap);
            }
        }

        #endregion //Public

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="DrawStyleTransactionTicket"/> class.
        /// </summary>
        /// <param name="drawStyle">The draw style applied to this transaction.</param>
        /// <param name="dataSources">The data sources to provide with the transaction.</param>
        /// <param name="roleToDataMap">The draw style role to data mapping.</param>
        public DrawStyleTransactionTicket(IcsDrawStyle drawStyle, IEnumerable<ICS_Data> dataSources, IDictionary<string, ICS_Data> roleToDataMap)
        {
            Contract.Requires(drawStyle != null);
            Contract.Requires(dataSources != null);
            Contract.Requires(roleToDataMap != null);

            this.DrawStyle = drawStyle;
            // The data source sequence is stored as given and is not copied.
            this.DataSources = dataSources;
            // The map passed in is kept by reference, so the caller can still change it.
            this._roleToDataMap = roleToDataMap;
        }
        #endregion // Constructors
    }
}
