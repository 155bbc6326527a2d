using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using log4net;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using System.Diagnostics.Contracts;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL
{
    /// <summary>
    /// given syntax for adding a series to ics chart using SPECSERIES syntax
    /// </summary>
    /// <example>
    /// given a syntax:
    /// SPECSERIES=SPECTICK@SPECID/ADDREPLACE
    /// SPECSERIES=SPECTICK@SPECID/ECON
    /// SPECSERIES=SPECTICK@SPECID/SEQUENTIAL
    /// if /ECON or /ADDREPLACE is used the type is defined,
    /// if /SEQUENTIAL is used or, no value is defined after slash, the defaults are defined by
    /// SyvaRelManager
    /// </example>
    internal enum AddSeriesType
    {
        /// <summary>
        /// Each Description is the suffix text after the slash in the syntax above. NullType stands
        /// for no suffix.
        /// </summary>
        [Description("ECON")]
        EconSeriesType,
        [Description("ADDREPLACE")]
        AddOrReplaceSeriesType,
        [Description("SEQUENTIAL")]
        SequentialSeriesType,
        [Description("NULL")]
        NullType
    }
}
