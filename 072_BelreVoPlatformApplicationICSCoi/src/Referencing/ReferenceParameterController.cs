/*
 * Presents references as a parameter editor with a name and an icon, and opens the references pane
 * when asked to edit. It is exported to MEF as one shared instance, under both its interface and
 * its own type.
 */
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.Application.Svg;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    [Export(typeof(IParameterController)), Export(typeof(ReferenceParameterController))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    public class ReferenceParameterController : IParameterController
    {
        private readonly IMessenger _messenger;

        [ImportingConstructor]
        public ReferenceParameterController(IMessenger messenger) {
            Contract.Requires(messenger != null);
            _messenger = messenger;
        }

        public string Name {
            get {
                var name = ReferenceManagerResources.ReferenceManagerName;
                Contract.Ensures(name != null);
                return name;
            }
        }

        public ImageSource Image {
            get {
                var image = SvgHelperFunctions.GetImageSource("pack://application:,,,/ICS_CoiComponent;component/Resources/reference-manager-icon.svg", null);
                Contract.Ensures(image != null);
                return image;
            }
        }

        public void Edit() {
            // This id matches OfficePaneManager.ReferencesPaneId, the pane that manager adds.
            _messenger.Send(new ShowPaneMessage("Pane.References"));
        }

        /// <summary>
        /// The parameter is only checked for null. Editing any parameter opens the same pane, with
        /// no focus on that parameter.
        /// </summary>
        public void Edit(ParameterIdentifier parameter) {
            Contract.Requires(parameter != null);
            this.Edit();
        }
    }
}
