using System.Diagnostics.Contracts;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    ///     This is to store chart template Data View custom stat enabled or disabled state.
    /// </summary>
    public class CustomStatState
    {
        #region Serialized Property

        /// <summary>
        ///     Corresponds to the name of the CustomStat or the ID of the BuiltInStat (to insure that the BuilInStat names can be
        ///     changed without breaking all the templates, unless the enum value is changed)
        /// </summary>
        public string StatName { get; set; }

        /// <summary>
        /// Whether the stat named by StatName is turned on in the chart template's Data View.
        /// </summary>
        public bool Enabled { get; set; }

        #endregion
    }
}
