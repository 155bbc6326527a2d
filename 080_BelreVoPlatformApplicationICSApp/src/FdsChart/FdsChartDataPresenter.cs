using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.FdsChart;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using log4net;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    public class FdsChartDataPresenter : FdsChartObjectViewModel
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof (FdsChartDataPresenter));
        private readonly AddFlags _addFlag;

        public static FdsChartDataPresenter CreateConnectedPresenter(
            [UIServices] IServiceProvider services, 
            string objectName)
        {
            Contract.Requires(services != null);
            Contract.Requires(objectName != null);

            var wrapper = services.GetServiceOrThrow<IChartWrapper>();

            // Returns null when no object with this name is attached to the view, so callers must
            // check for null rather than expect a throw.
            return !IsObjectConnectedToview(wrapper, objectName)
                ? null
                : new FdsChartDataPresenter(services, objectName, GetDataType(wrapper, objectName));
        }

        /// <summary>
        /// Create a connected convert, add the data
        /// </summary>
        public static FdsChartDataPresenter CreateAndConnectPresenter(
            [UIServices] IServiceProvider services, 
            AddFdsChartDataObjectParameters addObjectParameters)
        {
            Contract.Requires(services != null);
            Contract.Requires(addObjectParameters != null);

            var objectName = addObjectParameters.Name;

            var wrapper = services.GetServiceOrThrow<IChartWrapper>();
            // Returns null when the name is already attached; existing objects are never
            // overwritten or re-added here.
            if (IsObjectConnectedToview(wrapper, objectName))
            {
                return null;
            }

            // The presenter must be connected before the label, attributes and data are set,
            // because ReplaceData requires IsConnectedToView.
            var presenter = new FdsChartDataPresenter(services, objectName, addObjectParameters.AddFlag);
            presenter.ConnectToView(addObjectParameters.Label);

            // Union removes duplicate raw strings, and the HashSet then collapses equal parsed
            // attributes, so each pair is applied once.
            var attributes = new HashSet<Attribute<string>>(
                addObjectParameters.BuildAttributes
                    .Union(addObjectParameters.UserAttributes)
                    .Select(kvpAsString =>
                {
                    var kvp = FdsChartUtilities.GenerateAttributePair(kvpAsString);
                    var attributeName = kvp.Key;
                    var value = kvp.Value;
                    return new Attribute<string>(AttributeType.User, attributeName, value);
                }));
            presenter.Label = addObjectParameters.Label;
            presenter.SetObjectAttributes(attributes);

            // Date and time values are adjusted to the host time zone before they are stored,
            // according to the add flag.
            var dataVector =
                FdsChartUtilities.NormalizeDateTimeValues(
                    addObjectParameters.DataArray,
                    addObjectParameters.AddFlag,
                    services.GetServiceOrThrow<IHostSettingsService>().TimeZone);
            presenter.ReplaceData(dataVector);

            return presenter;
        }

        public FdsChartDataPresenter(
            [UIServices] IServiceProvider services,
            string objectName,
            AddFlags dataType)
            : base(services, objectName)
        {
            _addFlag = dataType;
        }

        public static AddFlags GetDataType(IChartWrapper fdsChartWrapper, string objectName)
        {
            AddFlags dataType;
            // A missing or unparsable data type attribute falls back to default(AddFlags) instead
            // of failing.
            if (!Enum.TryParse(GetObjectAttribute<string>(fdsChartWrapper, objectName, FdsChartConstants.DataType), out dataType))
            {
                dataType = default(AddFlags);
            }
            return dataType;
        }

        public AddFlags DataType
        {
            get
            {
                return _addFlag;
            }
        }

        /// <summary>
        /// Get the count of data vector.
        /// </summary>
        public int DataCount
        {
            get
            {
                return GetObjectAttribute<int>(FdsChartConstants.Size);
            }
        }

        public bool IsGenerated
        {
            get
            {
                return GetObjectAttribute<bool>(FdsChartConstants.IsDataFdsChartGeneratedAtttributeName);
            }
        }

        /// <summary>
        /// Get the data associated with this ViewModel
        /// </summary>
        public IEnumerable<object> Data
        {
            get
            {
                Contract.Requires(IsConnectedToView);

                var dataVector = GetDataVector();
                var outputData = NormalizeOutputData(dataVector);

                return outputData;
            }
        }

        /// <summary>
        /// Simple wrapper around the ICS dataCount, value extraction.
        /// The count (DC) represents either the numeric (eg. Double) datapoint count or the string datapoint count, 
        /// but *not* both.
        /// </summary>
        /// <returns>A single-element vector if dataCount &lt;= 1; else, the actual data values</returns>
        private IEnumerable<object> GetDataVector()
        {
            // A count of 0 or 1 is read as a single value, so an empty series still returns a
            // one-element vector, holding whatever Value returns, possibly null.
            if (DataCount <= 1)
            {
                var dataValue = GetObjectAttribute<object>(FdsChartConstants.Value);
                return new object[] { dataValue };
            }

            return GetObjectAttribute<object[]>(FdsChartConstants.Value);
        }

        public void ReplaceData(IEnumerable<object> data)
        {
            Contract.Requires(data != null);
            Contract.Requires(IsConnectedToView);

            if (!TryReplaceData(data, true)) // Expecting a data ViewModel to be in a consistent state..
            {
                throw new InvalidOperationException("Unable to replace FC::DATA " + Name);
            }
        }

        public bool TryReplaceData(IEnumerable<object> data, bool isRequired)
        {
            Contract.Requires(data != null, "data != null");

            // When isRequired is false, the replace is attempted even if the object is not
            // connected.
            if (isRequired && !IsConnectedToView)
            {
                return false;
            }

            var normalizedData = NormalizeInputData(data);
            FdsChartWrapper.ObjectAction(
                Name,
                ActionFlags.ACTION_OBJECT_VALUES,
                FdsChartConstants.ReplaceObjectAction,
                normalizedData);

            return true;
        }

        public void ReplaceDataStartingAt(IEnumerable<object> data, int startIndex)
        {
            Contract.Requires(data != null);
            Contract.Requires(startIndex >= 0);

            // Any() enumerates the sequence once and the normalization below enumerates it again,
            // so the sequence must yield the same items each time.
            if (!data.Any())
            {
                // Don't replace anything with an empty list of data.
                return;
            }

            var index = startIndex;
            var normalizedData = NormalizeInputData(data);

            foreach (var datum in normalizedData)
            {
                ReplacePointGrow(index, datum);
                // Checked arithmetic throws OverflowException instead of wrapping to a negative
                // index once the index passes int.MaxValue.
                index = checked(index + 1);
            }
        }

        public void ReplacePointGrow(int index, object data)
        {
            Contract.Requires(data != null);
            Contract.Requires(IsConnectedToView);

            // The point index is passed in the flags argument, cast to ActionFlags.
            FdsChartWrapper.ObjectAction(
                Name,
                (ActionFlags) index,
                FdsChartConstants.ReplacePointGrowObjectAction,
                data);
        }

        public void ReplaceLastData(IEnumerable<object> data)
        {
            Contract.Requires(data != null);
            Contract.Requires(IsConnectedToView);

            if (!data.Any())
            {
                return; // Don't replace anything with an empty list of data.
            }

            var normalizedData = NormalizeInputData(data);
            FdsChartWrapper.ObjectAction(
                Name,
                ActionFlags.ACTION_OBJECT_VALUES,
                FdsChartConstants.ReplaceLastObjectAction,
                normalizedData);
        }

        public void AppendData(IEnumerable<object> data)
        {
            Contract.Requires(data != null);
            Contract.Requires(IsConnectedToView);

            if (!data.Any())
            {
                return; // Don't replace anything with an empty list of data.
            }

            var normalizedData = NormalizeInputData(data);
            FdsChartWrapper.ObjectAction(
                Name,
                ActionFlags.ACTION_OBJECT_VALUES,
                FdsChartConstants.AppendObjectAction,
                normalizedData);
        }

        public void AppendLastData(IEnumerable<object> data)
        {
            Contract.Requires(data != null);
            Contract.Requires(IsConnectedToView);

            if (!data.Any())
            {
                return; // Don't replace anything with an empty list of data.
            }

            var normalizedData = NormalizeInputData(data);
            FdsChartWrapper.ObjectAction(
                Name,
                ActionFlags.ACTION_OBJECT_VALUES,
                FdsChartConstants.AppendLastObjectAction,
                normalizedData);
        }

        protected override void ConnectToViewCore(string label)
        {
            // Long series are created as Double in the view. UTC keeps its own flag and is not
            // converted.
            var objectFlag = IntToFloatNormalizer.NormalizeAddFlag(_addFlag);
            // The object starts empty; values are added later through the replace and append
            // actions.
            FdsChartWrapper.AddObject<object>(Name, ViewObjectType, objectFlag, label, new object[0]);
        }

        /// <summary>
        /// Remove the data view model from the view... releases or removes it from the address space.
        /// </summary>
        protected override void DisconnectFromViewCore()
        {
            // The object is unset from every parent array before it is deleted, so no array keeps
            // a link to the deleted object.
            foreach (var parentName in GetParentNamesOfType(ObjectType.FC_ARRAY))
            {
                FdsChartWrapper.UnsetChild(parentName, Name, ChildFlags.CHILD_DISCONNECT_ONLY);
            }

            FdsChartWrapper.DeleteObject(Name, DeleteFlags.DELETE_POINT_ONLY_FLAG);
        }

        protected override ObjectType ViewObjectType
        {
            get { return ObjectType.FC_DATA; }
        }

        /// <summary>
        /// Specify that the data elements of this view model are instead to be treated as index values (in a parent vector).
        /// </summary>
        public bool TreatDataAsIndexValues
        {
            get { return GetObjectAttribute<bool>(FdsChartConstants.TreatAsIndex); }
            set { SetObjectAttribute<bool>(new Attribute<bool>(AttributeType.User, FdsChartConstants.TreatAsIndex, value)); }
        }

        #region Data Normalizations - works around FDSChart idiosyncracies

        /// <summary>
        /// Get the data in the expected input form.
        /// Defensively replace NA objects with the correct typed NA.
        /// </summary>
        private IEnumerable<object> NormalizeInputData(IEnumerable<object> inputData)
        {
            Contract.Requires(inputData != null);

            // NA values are first replaced with the NA typed by _addFlag, and only then are long
            // values converted to double. This order makes a Long series convert a long-typed NA.
            inputData = ProjectDataValuesOrNa(_addFlag, inputData);
            var normalizedInputData = IntToFloatNormalizer.NormalizeData(_addFlag, inputData);

            return normalizedInputData;
        }

        /// <summary>
        /// Get the data in the output form which may differ from the normalized input form.
        /// Null values are replaced with the correctly typed NA.
        /// </summary>
        private IEnumerable<object> NormalizeOutputData(IEnumerable<object> data)
        {
            Contract.Requires(data != null);

            foreach (var d in data)
            {
                if (d == null)
                {
                    // Null values read from the view come back as the NA typed for this series, so
                    // callers never see null.
                    yield return GetNaDataValue(_addFlag);
                }
                else
                {
                    yield return d;
                }
            }
        }

        private static object GetNaDataValue(AddFlags addFlag)
        {
            switch (addFlag)
            {
                // UTC values are stored as longs, so they share the long NA.
                case AddFlags.ADD_INT_DATA:
                case AddFlags.ADD_UTC_DATA:
                    return NA.NAFromT<long>();
                case AddFlags.ADD_STRING_DATA:
                    return NA.NAFromT<string>();
                // Double and any other flag fall back to the double NA.
                default:
                    return NA.NAFromT<double>();
            }
        }

        private static class IntToFloatNormalizer
        {
            /// <summary>
            /// Since the viewer doesn't support longs, we'll need to convert them into floats.
            /// </summary>
            public static IEnumerable<object> NormalizeData(AddFlags addFlag, IEnumerable<object> data)
            {
                Contract.Requires(data != null);

                // Only Long data is converted; all other flags pass through unchanged. The
                // conversion is lazy and runs when the result is enumerated.
                return addFlag != AddFlags.ADD_INT_DATA
                    ? data
                    : NormalizeDataCore(data);
            }

            private static IEnumerable<object> NormalizeDataCore(IEnumerable<object> data)
            {
                foreach (var d in data)
                {
                    yield return NaConvert.Convert<double>(d);
                }
            }

            public static AddFlags NormalizeAddFlag(AddFlags addFlag)
            {
                // This must match NormalizeData: a Long series is created as Double, so the values
                // written to it must be doubles as well.
                return addFlag != AddFlags.ADD_INT_DATA
                    ? addFlag
                    : AddFlags.ADD_FLOAT_DATA;
            }
        }

        /// <summary>
        /// Coerce an NA into a type-consistent NA; example, we've found that FDSChart
        /// will currently choke when trying to put an untyped, generic NA into a
        /// data vector.  By coercing it into a typed NA, we flow in a type-correct
        /// NA that FDSChart understands.  Null values are treated as NA as well.
        /// </summary>
        private static IEnumerable<object> ProjectDataValuesOrNa(AddFlags addFlag, IEnumerable<object> dataVector)
        {
            Contract.Requires(dataVector != null);

            foreach (var d in dataVector)
            {
                // Null counts as NA. The check uses the exact type, so only values whose runtime
                // type is exactly NA are replaced; subclasses of NA pass through unchanged.
                if ((d == null ? typeof (NA) : d.GetType()) == typeof (NA))
                {
                    yield return GetNaDataValue(addFlag);
                }
                else
                {
                    yield return d;
                }
            }
        }

        #endregion
    }
}
