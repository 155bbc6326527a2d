/*
 * Creates a new presentation through the application wrapper and reports how to address it later.
 * The result holds the open-presentation id computed by OpenPresentationIdHelper and the
 * presentation's FullName. It takes no input and holds only the wrapper.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using Microsoft.Office.Core;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A handler for PowerPoint Adding Presentation
    /// </summary>
    public partial class AddPresentationHandler : IPrimitiveHandler
    {
        /// <summary>
        /// The constructor rejects null, so Invoke calls this wrapper without further checks.
        /// </summary>
        private readonly IPowerPointApplicationWrapper _applicationWrapper;

        /// <summary>
        /// Constructor
        /// </summary>
        public AddPresentationHandler(IPowerPointApplicationWrapper applicationWrapper)
        {
            _applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
        }

        /// <inheritdoc />
        public string Name => "presentation.experimental.addPresentation";

        /// <summary>
        /// A Method to handle the Adding PowerPoint Presentation
        /// </summary>
        public AddPresentationResult Invoke()
        {
            var newPptPresentation = _applicationWrapper.AddPresentation(MsoTriState.msoTrue);
            // Both fields are read from the same newly added presentation object, so the id and
            // name always describe the presentation just created.
            return new AddPresentationResult
            {
                OpenPresentationId = OpenPresentationIdHelper.GetOpenPresentationId(newPptPresentation),
                FullName = newPptPresentation.FullName
            };
        }
    }
}
