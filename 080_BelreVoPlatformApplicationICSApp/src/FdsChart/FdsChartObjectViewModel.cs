using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    /// <summary>
    /// The base class for all FdsChart objects and plots.
    /// </summary>
    public abstract partial class FdsChartObjectViewModel : ViewModelBase, IDisposable
    {
        #region Members

        private static readonly log4net.ILog Logger = log4net.LogManager.GetLogger(typeof(FdsChartObjectViewModel));

        #endregion Members

        #region Public/Protected Methods and Operators

        /// <summary>
        /// The engine object must not already be connected, and it must exist once the derived
        /// class returns; the subclass hook is responsible for creating or linking it under the
        /// given label.
        /// </summary>
        public void ConnectToView(string label)
        {
            Contract.Requires(!IsConnectedToView);
            Contract.Ensures(IsConnectedToView);

            ConnectToViewCore(label);
        }

        /// <remarks>
        /// Presenters of objects that the model creates (series, plots) don't connect them.
        /// </remarks>
        protected virtual void ConnectToViewCore(string label)
        {
            throw new NotSupportedException("Connecting this object to the view is not supported.");
        }

        /// <summary>
        /// This may be called repeatedly, and calling it when nothing is connected returns without
        /// touching the engine. The postcondition still holds because the object is already
        /// unconnected.
        /// </summary>
        public void DisconnectFromView()
        {
            Contract.Ensures(!IsConnectedToView);

            if (!IsConnectedToView)
            {
                return;
            }

            DisconnectFromViewCore();
        }

        /// <summary>
        /// Runs only while connected. On return the engine must no longer report the object, or the
        /// postcondition of DisconnectFromView fails.
        /// </summary>
        protected virtual void DisconnectFromViewCore()
        {
            throw new NotSupportedException("Disconnecting this object from the view is not supported.");
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FdsChartObjectViewModel" /> class.
        /// </summary>
        /// <param name="services">The services.</param>
        /// <param name="objectName">Name of this chart object.</param>
        /// <exception cref="System.ArgumentNullException">The composition or object name are null.</exception>
        protected FdsChartObjectViewModel(IServiceProvider services, string objectName) : base(services)
        {
            // Security: Protect against an incorrect object name.
            if (objectName == null)
            {
                throw new ArgumentNullException("objectName");
            }

            //
            // Set up the object.
            //

            this.Name = objectName;

            this.FdsChartWrapper = services.GetService<IChartWrapper>();

            if (this.FdsChartWrapper == null)
            {
                throw new InvalidOperationException(IcsApplicationStrings.ChartWrapperServiceRequiredError);
            }

            // The type is checked only when the name already refers to a live engine object. Names
            // not yet connected are accepted and are not checked later by this class.
            if (this.IsConnectedToView)
            {
                this.VerifyViewObjectType();
            }
        }

        /// <summary>
        /// This differs from GetObjectAttribute&lt;string&gt; because it adds NO_VECTORS.
        /// Vector-valued attributes are excluded from this string read.
        /// </summary>
        protected string GetObjectProperty(string propertyName)
        {
            if (propertyName == null)
            {
                throw new ArgumentNullException("propertyName");
            }

            string attributeValue = FdsChartWrapper.GetAttribute<string>(
                this.Name,
                GetFlags.GET_ALL_ATTRS | GetFlags.GET_NO_VECTORS,
                attributeName: propertyName);

            return attributeValue;
        }

        /// <summary> 
        /// Gets the value of the named attribute for the FDS chart object. This is a generic method and can be used to
        /// get the value of attributes of any type.
        /// </summary>
        /// <typeparam name="T">
        /// Type of the attribute value to retrieve. The type must match the type of the attribute. No type conversion
        /// is performed by this method.
        /// </typeparam>
        /// <param name="attributeName">Name of the attribute for which to get the value.</param>
        /// <returns>The value of the named attribute for the FDS chart object as an instance of type T.</returns>
        protected T GetObjectAttribute<T>(string attributeName)
        {
            return GetObjectAttribute<T>(FdsChartWrapper, Name, attributeName);
        }

        /// <summary> 
        /// Gets the value of the named attribute for the FDS chart object. This is a generic method and can be used to
        /// get the value of attributes of any type.
        /// </summary>
        /// <typeparam name="T">
        /// Type of the attribute value to retrieve. The type must match the type of the attribute. No type conversion
        /// is performed by this method.
        /// </typeparam>
        /// <param name="fdsChartWrapper">The wrapper on which to get the attribute.</param>
        /// <param name="objectName">The name of the object.</param>
        /// <param name="attributeName">Name of the attribute for which to get the value.</param>
        /// <returns>The value of the named attribute for the FDS chart object as an instance of type T.</returns>
        protected static T GetObjectAttribute<T>(IChartWrapper fdsChartWrapper, string objectName, string attributeName)
        {
            Contract.Requires(fdsChartWrapper != null);
            Contract.Requires(objectName != null);
            // An empty attribute name is rejected, not only a null one. The object name may be
            // empty.
            Contract.Requires(false == string.IsNullOrEmpty(attributeName));

            var attribute = fdsChartWrapper.GetAttribute<T>(
                objectName,
                GetFlags.GET_ALL_ATTRS,
                attributeName);

            return attribute;
        }

        /// <summary>
        /// Sets the named attribute on the associated FDS chart object.
        /// </summary>
        /// <typeparam name="T">The type of the value.</typeparam>
        /// <param name="attribute">The attribute value to set.</param>
        protected void SetObjectAttribute<T>(Attribute<T> attribute)
        {
            Contract.Requires(attribute != null);

            switch (attribute.Type)
            {
                case AttributeType.User:
                    this.FdsChartWrapper.SetAttribute(this.Name, SetFlags.UserAttribute, attribute.Name, attribute.Value);
                    break;

                case AttributeType.Application:
                    this.FdsChartWrapper.SetAttribute(this.Name, SetFlags.SET_APP_FLAGS, attribute.Name, attribute.Value);
                    break;

                default:
                    throw new NotSupportedException(attribute.Type + " not supported.");
            }
        }

        protected void ResetObjectAttribute(string attributeName)
        {
            Contract.Requires(!string.IsNullOrEmpty(attributeName));

            this.FdsChartWrapper.ResetAttribute(this.Name, attributeName);
        }

        /// <summary>
        /// Attributes are grouped by type so the engine receives at most two bulk calls.
        /// </summary>
        protected void SetObjectAttributes(ISet<Attribute<string>> attributes)
        {
            Contract.Requires(attributes != null);

            var userAttributes = new List<KeyValuePair<string, string>>();
            var appAttributes  = new List<KeyValuePair<string, string>>();

            // An unsupported type throws while the set is still being grouped. In that case
            // nothing has been written, so the object is not left partly updated.
            foreach (var attribute in attributes)
            {
                var kvp = new KeyValuePair<string, string>(attribute.Name, attribute.Value);

                switch (attribute.Type)
                { 
                    case AttributeType.User:
                        userAttributes.Add(kvp);
                        break;

                    case AttributeType.Application:
                        appAttributes.Add(kvp);
                        break;

                    default:
                        throw new NotSupportedException(attribute.Type + " not supported.");
                }  
            }

            // Application attributes are written before user attributes. Both writes pass SILENT.
            // An empty group is still passed through as an empty list.
            this.FdsChartWrapper.SetAttributes(this.Name, SetFlags.SET_APP_FLAGS | SetFlags.Silent, appAttributes);
            this.FdsChartWrapper.SetAttributes(this.Name, SetFlags.UserAttribute | SetFlags.Silent, userAttributes);
        }

        /// <summary>
        /// Unsets the given children on this chart object.
        /// </summary>
        /// <param name="childrenNames">The names of the child objects to unset.</param>
        public void UnsetChildren(IEnumerable<string> childrenNames)
        {
            Contract.Requires(childrenNames != null);
            Contract.Requires(this.IsConnectedToView);

            this.FdsChartWrapper.UnsetChildren(this.Name, childrenNames, ChildFlags.CHILD_USER);
        }

        /// <summary>
        /// Sets the given children on this chart object.
        /// </summary>
        /// <param name="childrenNames">The names of the child objects to set.</param>
        public void SetChildren(IEnumerable<string> childrenNames)
        {
            Contract.Requires(childrenNames != null);
            Contract.Requires(this.IsConnectedToView);

            this.FdsChartWrapper.SetChildren(this.Name, childrenNames, ChildFlags.CHILD_USER);
        }
        #endregion Public/Protected Methods and Operators

        #region Public Properties

        /// <summary>
        /// Determines whether this chart object is attached to an actual object in the model.
        /// </summary>
        public bool IsConnectedToView
        {
            // Every call asks the engine again through the IsObject attribute, so the result can
            // change between reads without any change to this instance.
            get
            {
                return IsObjectConnectedToview(this.FdsChartWrapper, this.Name);
            }
        }

        private bool IsDisposed { get; set; }

        protected IChartWrapper FdsChartWrapper { get; private set; }

        public string Name { get; private set; }

        /// <summary>
        /// Connection is defined only as the engine's IsObject attribute for the name. A name with
        /// no engine object reports false.
        /// </summary>
        public static bool IsObjectConnectedToview(IChartWrapper fdsChartWrapper, string objectName)
        {
            return GetObjectAttribute<bool>(fdsChartWrapper, objectName, FdsChartConstants.IsObject);
        }
        #endregion Public Properties

        #region Properties

        /// <summary>
        /// Gets the names of the children of this object.
        /// </summary>
        /// <value>
        /// The names of the children of this object.
        /// </value>
        protected IEnumerable<string> ChildrenNames
        {
            get
            {
                Contract.Requires(IsConnectedToView);

                return GetObjectAttribute<IEnumerable<string>>(FdsChartConstants.Children);
            }
        }

        /// <summary>
        /// Returns the names of all the parents of this object.
        /// </summary>
        /// <value>
        /// The parents.
        /// </value>
        protected IEnumerable<string> ParentNames
        {
            get
            {
                Contract.Requires(IsConnectedToView);

                return GetObjectAttribute<IEnumerable<string>>(FdsChartConstants.Parents);
            }
        }

        /// <summary>
        /// This returns an empty array when not connected, whereas ParentNames fails its
        /// precondition in that case. Only page, plot and legend are mapped. Any other type throws
        /// NotSupportedException.
        /// </summary>
        protected IEnumerable<string> GetParentNamesOfType(ObjectType objectType)
        {
            if (!this.IsConnectedToView)
            {
                return new string[0];
            }

            GetFlags objectTypeAsGetFlag;

            switch (objectType)
            {
                case ObjectType.FC_PAGE:
                    objectTypeAsGetFlag = GetFlags.GET_TYPE_PAGE;
                    break;

                case ObjectType.FC_PLOT:
                    objectTypeAsGetFlag = GetFlags.GET_TYPE_PLOT;
                    break;

                case ObjectType.FC_LEGEND:
                    objectTypeAsGetFlag = GetFlags.GET_TYPE_LEGEND;
                    break;

                default:
                    throw new NotSupportedException(string.Format("Object type '{0}' does not have a mapped get flag.", objectType));
            }

            // The engine request reuses the object type's numeric value as the type filter, so
            // both enums must keep matching values for these three members.
            Debug.Assert((int)objectType == (int)objectTypeAsGetFlag);

            var parentsOfType = this.FdsChartWrapper.GetAttribute<string[]>(this.Name, objectTypeAsGetFlag, FdsChartConstants.ParentByType);

            return parentsOfType;
        }

        /// <summary>
        /// This follows the same rules as GetParentNamesOfType: an empty array when unconnected,
        /// the same three mapped types, and a query by ChildrenByType instead.
        /// </summary>
        protected IEnumerable<string> GetChildrenNamesOfType(ObjectType objectType)
        {
            if (!this.IsConnectedToView)
            {
                return new string[0];
            }

            GetFlags objectTypeAsGetFlag;

            switch (objectType)
            {
                case ObjectType.FC_PAGE:
                    objectTypeAsGetFlag = GetFlags.GET_TYPE_PAGE;
                    break;

                case ObjectType.FC_PLOT:
                    objectTypeAsGetFlag = GetFlags.GET_TYPE_PLOT;
                    break;

                case ObjectType.FC_LEGEND:
                    objectTypeAsGetFlag = GetFlags.GET_TYPE_LEGEND;
                    break;

                default:
                    throw new NotSupportedException(string.Format("Object type '{0}' does not have a mapped get flag.", objectType));
            }

            // Keep ObjectType and GetFlags numerically aligned for page, plot and legend.
            Debug.Assert((int)objectType == (int)objectTypeAsGetFlag);

            var childrenOfType = this.FdsChartWrapper.GetAttribute<string[]>(
                this.Name,
                objectTypeAsGetFlag,
                FdsChartConstants.ChildrenByType);

            return childrenOfType;
        }

        /// <summary>
        /// Gets the user attributes associated with this object in dictionary format where the key is the name of 
        /// the attribute.  Attributes are turned into strings.
        /// </summary>
        /// <value>
        /// The user attributes.
        /// </value>
        public IDictionary<string, string> UserAttributes 
        { 
            get 
            {
                if (!this.IsConnectedToView)
                {
                    return new Dictionary<string, string>();
                }

                return this.GetAttributes(GetFlags.GET_USER_ATTRS);
            }
        }

        /// <summary>
        /// Gets the application attributes associated with this object in dictionary format where the key is the name of 
        /// the attribute.  Attributes are turned into strings.
        /// </summary>
        /// <value>
        /// The application attributes.
        /// </value>
        public IDictionary<string, string> AppAttributes
        {
            get
            {
                if (!this.IsConnectedToView)
                {
                    return new Dictionary<string, string>();
                }

                return this.GetAttributes(GetFlags.GET_APP_ATTRS);
            }
        }

        /// <summary>
        /// Gets the attributes based on the flag isse to the fdsChartWrapper.
        /// </summary>
        /// <param name="flag">The flag identifying the type of vector attributes to return e.g. app or user.</param>
        private Dictionary<string, string> GetAttributes(GetFlags flag)
        {
            var attributes = new Dictionary<string, string>();

            foreach (var attributeName in this.GetObjectAttribute<string[]>(FdsChartConstants.Attributes))
            {
                // Only get the non-vector attributes.
                if (!this.FdsChartWrapper.GetAttribute<bool>(this.Name, flag, attributeName))
                {
                    // The value is read with ALL_ATTRS rather than the filter flag, so it is the
                    // attribute's value whatever its kind.
                    var attributeValue = GetObjectAttribute<string>(attributeName);

                    // Dictionary.Add throws if the engine lists the same attribute name twice.
                    attributes.Add(attributeName, attributeValue);
                }
            }

            return attributes;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Redraw the chart view for this object.
        /// </summary>
        public void RefreshView()
        {
            this.FdsChartWrapper.Refresh();
        }
        #endregion

        #region Public IndicatorFormData Properties

        public string Label
        {
            get
            {
                return GetObjectAttribute<string>(FdsChartConstants.Label);
            }
            // Labels are stored as user attributes. Null is rejected but an empty string is passed
            // through.
            set
            {
                Contract.Requires(value != null);

                var attribute = new Attribute<string>(
                    AttributeType.User,
                    FdsChartConstants.Label,
                    value);

                this.SetObjectAttribute(attribute);
            }
        }

        #endregion

        #region Connected Object Verification

        protected abstract ObjectType ViewObjectType { get; }

        /// <summary>
        /// The engine's ObjectType attribute is compared as an int against the derived class's
        /// ViewObjectType. For example, a plot presenter bound to a legend's name throws here.
        /// </summary>
        private void VerifyViewObjectType()
        {
            Contract.Requires(this.IsConnectedToView);

            var connectedObjectType = this.GetObjectAttribute<int>(FdsChartConstants.ObjectType);
            var expectedObjectType = (int)this.ViewObjectType;

            if (connectedObjectType != expectedObjectType)
            {
                throw new InvalidOperationException(string.Format("View object type mismatch.\n"
                                                                 + "Connected Object Type: '{0}'\n"
                                                                 + "Expected Object Type: '{1}'",
                                                                   connectedObjectType,
                                                                   expectedObjectType));
            }
        }

        #endregion

        #region IDisposable

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only marks the instance as disposed, and later calls return at once. Overrides should
        /// release their own resources and still call this base method.
        /// </summary>
        protected virtual void Dispose(bool isDisposing)
        {
            if (this.IsDisposed)
            {
                return;
            }

            this.IsDisposed = true;
        }

        #endregion
    }
}
