/*
 * Receives command events through COM and hands each one to a dispatcher, which is built from the
 * director's Excel application whenever the director property is set. That property must be set
 * before ProcessCommand runs. Exceptions from dispatching are logged and never propagate to the
 * caller.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.DocViewerOI.CoiHandlerHelpers;
using BelreVo.DocViewerOI.Services;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;

namespace BelreVo.DocViewerOI
{
    [ComVisible(true)]
    [ProgId("DocViewerOI.CoiHandler")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("4535F09D-5028-4273-A38F-29A92D304EC4")]
    public class CoiHandler : ICoiComponent
    {
        private ICoiDirectorInternal _coiDirectorInternal;

        private CoiCommandDispatcher _coiCommandDispatcher;

        public void ProcessCommand(ICoiEvent coiEvent)
        {
            try
            {
                _coiCommandDispatcher.ExecuteCommand(coiEvent);
            }
            catch (Exception ex)
            {
                // Unknown action IDs reach this point as NotSupportedException from the
                // dispatcher, so they are logged rather than reported to the caller.
                Log.Error("Failed to process action ID: " + coiEvent.ActionID, ex);
            }
        }

        public ICoiDirectorInternal CoiDirectorInternal
        {
            get
            {
                return _coiDirectorInternal;
            }
            set
            {
                AppDomainEnvironment.FixShutdownMode();

                _coiDirectorInternal = value;
                // Each new director replaces the dispatcher. The "as" cast passes null if the
                // context's application is not an Excel application.
                _coiCommandDispatcher = new CoiCommandDispatcher(((ICoiContext)_coiDirectorInternal.Context).Application as Microsoft.Office.Interop.Excel.Application);
            }
        }
    }
}
