/*
 * Carries the formula collection, service type and target mode that Magic.Convert sends to and
 * updates from the remote service.
 */
using System.Collections.Generic;

using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;

namespace BelreVo.QRLib.Data
{
    class Options
    {
        public enum eTargetMode { eFql, eScreening };

        public ICollection<Formula> ls_formula;
        public RemoteFctCommandFactory.ServiceType serviceType;
        public eTargetMode targetMode;
    }
}
