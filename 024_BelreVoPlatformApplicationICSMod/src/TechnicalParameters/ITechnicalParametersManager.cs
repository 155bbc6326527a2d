/*
 * Declares reading technical parameters as a string-to-string dictionary and setting them from any
 * string dictionary.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Documents;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.TechnicalParameters
{
    public interface ITechnicalParametersManager
    {
        Dictionary<string, string> GetParameterList();

        void SetTechnicalParameter(IDictionary<string, string> techParams);
    }



}
