using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Xml;
using BelreVo.Platform.Application.ICS.Application.Composition;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Resources;
using BelreVo.Platform.Application.ICS.Service;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    ///     Can be used to fetch and update user-defined labels.
    /// </summary>
    [Export(typeof (ILabelService))]
    [PartCreationPolicy(CreationPolicy.Any)]
    public class LabelService : ILabelService
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof (LabelService));

        /// <summary>
        ///     A task scheduler to ensure that the methods that read and write user labels are serialized
        ///     to each other such that the static resource manager is always immediately reflective of the latest
        ///     user labels.
        /// </summary>
        private static readonly TaskScheduler UserLabelScheduler = new SequentialTaskScheduler();

        /// <summary>
        ///     The implementation of the <see cref="IStaticResourceManager" />.
        /// </summary>
        private readonly IStaticResourceManager _resourceManager;

        /// <summary>
        ///     The protocol factory that provides protocols that can be used to interact with the service
        ///     layer.
        /// </summary>
        private readonly IServiceProtocolFactory _protocolFactory;

        /// <summary>
        ///     Used to notify users of errors.
        /// </summary>
        private readonly IErrorNotifier _errorNotifier;

        /// <summary>
        ///  Uses the provided services to create a new instance of a <see cref="LabelService"/>.
        /// </summary>
        /// <param name="services"> The services that should be used. </param>
        public LabelService(IServiceProvider services)
        {
            Contract.Requires(services != null);
            _resourceManager = services.GetServiceOrThrow<IStaticResourceManager>();
            _protocolFactory = services.GetServiceOrThrow<IServiceProtocolFactory>();
            _errorNotifier = services.GetServiceOrThrow<IErrorNotifier>();
        }

        /// <summary>
        /// Creates a new instance of a <see cref="LabelService"/>
        /// </summary>
        /// <param name="resourceManager"> The static resource manager that will be used by this instance. </param>
        /// <param name="protocolFactory"> A protocol factory that will be used to send requests to the service layer. </param>
        /// <param name="errorNotifier"> Used to notify users of errors. </param>
        [ImportingConstructor]
        public LabelService(
            IStaticResourceManager resourceManager, [TORVOZOProtocolFactory] IServiceProtocolFactory protocolFactory,
            IErrorNotifier errorNotifier)
        {
            Contract.Requires(resourceManager != null);
            Contract.Requires(protocolFactory != null);
            Contract.Requires(errorNotifier != null);
            _resourceManager = resourceManager;
            _protocolFactory = protocolFactory;
            _errorNotifier = errorNotifier;
        }

        /// <inheritdoc />
        public Task<IEnumerable<FdsChartPropertyDefinition>> FetchBelreVoLabelsAsync()
        {
            Contract.Ensures(Contract.Result<Task<IEnumerable<FdsChartPropertyDefinition>>>() != null);
            // Not queued on UserLabelScheduler; this reads only LabelsXml, never the user labels.
            var task = Tasks.Run(() =>
            {
                // The parser fills two lists from the same XML; only the first is kept here.
                FdsChartPropertyXmlParser.ParsePropertyDefinitions(
                    _resourceManager.LabelsXml,
                    out var belrevoLabels,
                    out _);
                // Include the static labels (i.e. labels defined in the xml)
                // That is, this method does not include all of the dynamically defined labels.
                return belrevoLabels;
            });
            return task;
        }

        /// <inheritdoc />
        public Task<IEnumerable<FdsChartPropertyDefinition>> FetchSeriesLabelsAsync()
        {
            Contract.Ensures(Contract.Result<Task<IEnumerable<FdsChartPropertyDefinition>>>() != null);
            var task = Tasks.Run(() =>
            {
                // Same parse as FetchBelreVoLabelsAsync; only the second list is kept.
                FdsChartPropertyXmlParser.ParsePropertyDefinitions(
                    _resourceManager.LabelsXml,
                    out _,
                    out var seriesLabels);
                // Include the static labels (i.e. labels defined in the xml)
                // That is, this method does not include all of the dynamically defined labels.
                return seriesLabels;
            });
            return task;
        }

        /// <inheritdoc />
        public Task<IList<FdsChartPropertyDefinition>> FetchUserLabelsAsync()
        {
            Contract.Ensures(Contract.Result<Task<IList<FdsChartPropertyDefinition>>>() != null);
            // Runs on UserLabelScheduler so a read never overlaps a SaveUserLabelsAsync that is
            // still writing.
            var task = Task<IList<FdsChartPropertyDefinition>>.Factory.StartNew(() =>
            {
                var userLabelXml = _resourceManager.UserPropertyLabels;
                try
                {
                    // Copied into a new list so callers can change the result without touching the
                    // parser's collection.
                    var parser = new UserLabelFileParser(userLabelXml);
                    return new List<FdsChartPropertyDefinition>(parser.UserLabels);
                }
                catch (XmlException x)
                {
                    // Malformed stored XML is reported once and then wiped, so the next fetch
                    // parses an empty value instead of failing again.
                    _errorNotifier.NotifyError(string.Format(ModelStrings.UserLabelErrorFormat, x.Message));
                    Log.Error("Invalid user label format", x);
                    _resourceManager.UserPropertyLabels = string.Empty;
                    return new List<FdsChartPropertyDefinition>();
                }
            }, CancellationToken.None, TaskCreationOptions.None, UserLabelScheduler);
            return task;
        }

        /// <inheritdoc />
        public Task SaveUserLabelsAsync(string labels)
        {
            Contract.Requires(labels != null);
            Contract.Ensures(Contract.Result<Task>() != null);
            var task = Task.Factory.StartNew(() =>
            {
                // Check to make sure labels are valid
                new UserLabelFileParser(labels);                
                // Only update the static resource manager  value if we successfully wrote to the server.
                var request = new SaveAppDocStringRequest()
                {
                    FileName = "USERPROPS",
                    FileSignature = "ICS_PROPS",
                    Key = "PROPLIST",
                    Value = labels
                };

                // Runs on UserLabelScheduler, after any queued fetch, so the resource manager
                // changes in the order calls were made.
                var response = _protocolFactory.CreateProtocol<SaveAppDocStringResponse>().Execute(request);

                // On any status other than Success, the cached labels stay as they were and the
                // task still completes without an error.
                if (response.Status == IcsServiceStatus.Success)
                {
                    _resourceManager.UserPropertyLabels = labels;
                }
            }, CancellationToken.None, TaskCreationOptions.None, UserLabelScheduler);
            return task;
        }
    }
}
