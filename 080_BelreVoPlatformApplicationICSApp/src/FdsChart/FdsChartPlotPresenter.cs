using System;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    /// <summary>
    /// Wraps a plot that already exists in the chart engine. It cannot connect to or disconnect
    /// from the view, and it reads and writes visibility and the empty-plot message as user
    /// attributes.
    /// </summary>
    public class FdsChartPlotPresenter : FdsChartObjectViewModel
    {
        /// <summary>
        /// Initializes a <see cref="FdsChartPlotPresenter"/> and connects the presenter to an object
        /// already present in the view.
        /// </summary>
        /// <param name="services">The services.</param>
        /// <param name="objectName">Name of the connected plot.</param>
        /// <returns>The created instance of the FdsChartPlotViewModel. Null if the plot does not exist in the view.</returns>
        /// <exception cref="System.ArgumentNullException">The composition or plot name are null.</exception>
        public static FdsChartPlotPresenter CreateConnectedPresenter([UIServicesAttribute]IServiceProvider services, string objectName)
        {
            Contract.Requires(services != null);
            Contract.Requires(objectName != null);

            if (false == FdsChartObjectViewModel.IsObjectConnectedToview(services.GetServiceOrThrow<IChartWrapper>(), objectName))
            {
                return null;
            }

            return new FdsChartPlotPresenter(services, objectName);
        }

        public FdsChartPlotPresenter(IServiceProvider services, string objectName)
            : base(services, objectName)
        { }

        /// <summary>
        /// Plots are never created through this presenter, so ConnectToView always throws for it.
        /// </summary>
        protected override void ConnectToViewCore(string label)
        {
            throw new NotSupportedException("Connecting a plot presenter to the view is not supported.");
        }

        protected override ObjectType ViewObjectType
        {
            get
            {
                return ObjectType.FC_PLOT;
            }
        }

        /// <summary>
        /// DisconnectFromView returns early when nothing is connected; otherwise this throws. A
        /// connected plot therefore cannot be disconnected through this presenter.
        /// </summary>
        protected override void DisconnectFromViewCore()
        {
            throw new NotSupportedException("Disconnecting a plot presenter from the view is not supported.");
        }

        /// <summary>
        /// Visibility is a user attribute named "Visible" and is read and written as a bool.
        /// </summary>
        public bool IsVisible
        {
            get
            {
                return GetObjectAttribute<bool>("Visible");
            }
            set
            {
                var attributeType = "Visible";

                this.SetObjectAttribute(new Attribute<bool>(
                    AttributeType.User,
                    attributeType,
                    value));
            }
        }

        public string EmptyMessage
        {
            get
            {
                return GetObjectAttribute<string>(FdsChartConstants.EmptyPlotMessage);
            }
            set
            {
                this.SetObjectAttribute(new Attribute<string>(
                    AttributeType.User,
                    FdsChartConstants.EmptyPlotMessage,
                    value));
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this <see cref="FdsChartPlotPresenter"/> is forced
        /// into visibility so user can see text.
        /// </summary>
        /// <value>
        ///   <c>true</c> if visible_no_ccupdate; otherwise, <c>false</c>.
        /// </value>
        public bool IsEmptyMessageForcedVisible
        {
            get
            {
                return GetObjectAttribute<bool>(FdsChartConstants.ForceEmptyPlotMessageAttributeName);
            }
            set
            {
                SetObjectAttribute(new Attribute<bool>(
                    AttributeType.User,
                    FdsChartConstants.ForceEmptyPlotMessageAttributeName,
                    value));
            }
        }
    }
}
