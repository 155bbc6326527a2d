using System;
using BelreVo.DocViewerOI.Services;
using BelreVo.Interop.CoiDirector;

namespace BelreVo.DocViewerOI.CoiHandlerHelpers
{
    /// <summary>
    /// Processes actions from the shared action menu.
    /// </summary>
    public class CoiCommandDispatcher
    {
        /// <summary>
        /// The Excel Application.
        /// </summary>
        private readonly Microsoft.Office.Interop.Excel.Application _excelApplication;

        /// <summary>
        /// Initializes a new instance of the <see cref="CoiCommandDispatcher"/> class.
        /// </summary>
        /// <param name="excel">The Excel Application.</param>
        public CoiCommandDispatcher(Microsoft.Office.Interop.Excel.Application excel)
        {
            // A single application reference is reused for every command this dispatcher handles.
            _excelApplication = excel;
        }

        /// <summary>
        /// Executes the selected action menu item.
        /// </summary>
        /// <param name="coiEvent">An instance of ICoiEvent interface.</param>        
        public void ExecuteCommand(ICoiEvent coiEvent)
        {
            // The action ID is compared with an exact, case-sensitive string match. Any other ID,
            // including a null one, falls through to the throw below.
            if (coiEvent.ActionID == OfficeDocViewerConstants.PasteDocViewerSourceLinkActionID)
            {
                // A new paster and clipboard getter are created for each command, so every paste
                // reads the clipboard as it is at that moment.
                var sourceLinkPaster = new SourceLinkPaster(_excelApplication, new ClipboardContentGetter());
                sourceLinkPaster.Paste();
                return;
            }

            // This throw is caught and logged by CoiHandler.ProcessCommand rather than shown to
            // the user.
            throw new NotSupportedException("Action '" + coiEvent.ActionID + "' is not supported");
        }
    }
}
