using BelreVo.Interop.DataService;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Presentation.Typeahead
{
    /// <summary>
    /// The format of the DataSetItems.
    /// </summary>
    public enum BelreVoTypeaheadSearchFormat
    {
        /// <summary>
        /// The order of members sets their integer values; appending is the only change that keeps
        /// stored values intact.
        /// </summary>
        Xml,
        Json,
        /// <summary>
        /// Not supported yet.
        /// </summary>
        Table
    }

    /// <summary>
    /// Describes a formatter that converts typeahead DataSetItems to strings.
    /// </summary>
    public interface IDataSetItemFormatter
    {
        /// <summary>
        /// Turns a single item into the text shown for it.
        /// </summary>
        string Format(TypeaheadDataSetItem item);
    }
}
