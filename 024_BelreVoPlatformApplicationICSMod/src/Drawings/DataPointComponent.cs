/*
 * Wraps one coordinate of a data point as a comparable value tagged with its DataType. A generic
 * subclass gives typed access, and a factory builds components from typed values, untyped values
 * or chart add flags. The untyped factory overload converts the value with NaConvert to the CLR
 * type chosen by the DataType and then calls the matching typed overload; the add-flag overload
 * first finds the DataType for the flag. JSON reading and writing for both classes goes through
 * DataPointComponentJsonConverter.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Serialization;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <remarks>
    /// The existence of this non-generic base class is for cases where we need to embed a DataPointComponent&lt;T&gt; in another class, and we don't want to subject the other class to generic parameters
    /// </remarks>
    [Serializable]
    [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
    [JsonConverter(typeof(DataPointComponentJsonConverter))]
    public abstract class DataPointComponent
    {
        private readonly DataType _dataPointComponentType;
        /// <summary>
        /// Stored as IComparable so the non-generic base can hold a value of any component type.
        /// </summary>
        private readonly IComparable _dataPointComponentValue;

        public DataType Type
        {
            get { return _dataPointComponentType; }
        }

        public IComparable Value
        {
            get { return _dataPointComponentValue; }
        }

        /// <summary>
        /// Parameterless constructor marked for Json.NET; it leaves both fields at their defaults,
        /// so Value is null.
        /// </summary>
        [JsonConstructor]
        private DataPointComponent() { }

        protected DataPointComponent(IComparable dataPointComponentValue, DataType dataPointComponentType)
        {
            // Every component built through the protected constructor holds a non-null value.
            Contract.Requires(dataPointComponentValue != null);

            _dataPointComponentValue = dataPointComponentValue;
            _dataPointComponentType = dataPointComponentType;
        }

        /// <summary>
        /// Shared placeholder component: the NA.Val double tagged as Float.
        /// </summary>
        public static readonly DataPointComponent Nill = new DataPointComponent<double>(NA.Val, DataType.Float);
    }

    [JsonConverter(typeof(DataPointComponentJsonConverter))]
    public class DataPointComponent<T> : DataPointComponent where T : IComparable
    {
        /// <summary>
        /// The cast cannot fail for instances made by the public constructor, because that
        /// constructor stores a T as the value.
        /// </summary>
        public new T Value { get { return (T)base.Value; } }

        public DataPointComponent(T dataPointComponentValue, DataType dataPointComponentType)
            : base(dataPointComponentValue, dataPointComponentType)
        {
        }
    }

    public static class DataPointComponentFactory
    {
        /// <summary>
        /// The dataPointComponentType argument is only checked by the contract; the stored tag is
        /// always DataType.Int, which this overload shares with the long overload.
        /// </summary>
        public static DataPointComponent<int> CreateDataPointComponent(int dataPointComponentValue, DataType dataPointComponentType)
        {
            Contract.Requires(dataPointComponentType == DataType.Int);

            var dataPointComponent = new DataPointComponent<int>(dataPointComponentValue, DataType.Int);
            return dataPointComponent;
        }

        public static DataPointComponent<long> CreateDataPointComponent(long dataPointComponentValue, DataType dataPointComponentType)
        {
            Contract.Requires(dataPointComponentType == DataType.Int);

            var dataPointComponent = new DataPointComponent<long>(dataPointComponentValue, DataType.Int);
            return dataPointComponent;
        }

        public static DataPointComponent<string> CreateDataPointComponent(string dataPointComponentValue, DataType dataPointComponentType)
        {
            Contract.Requires(dataPointComponentType == DataType.String);

            var dataPointComponent = new DataPointComponent<string>(dataPointComponentValue, DataType.String);
            return dataPointComponent;
        }

        public static DataPointComponent<DateTime> CreateDataPointComponent(DateTime dataPointComponentValue, DataType dataPointComponentType)
        {
            Contract.Requires(dataPointComponentType == DataType.Date || dataPointComponentType == DataType.DateTime);

            // Unlike the other typed overloads, this one stores the caller's tag, keeping Date and
            // DateTime apart.
            var dataPointComponent = new DataPointComponent<DateTime>(dataPointComponentValue, dataPointComponentType);
            return dataPointComponent;
        }

        /// <summary>
        /// The float and double overloads both store DataType.Float.
        /// </summary>
        public static DataPointComponent<float> CreateDataPointComponent(float dataPointComponentValue, DataType dataPointComponentType)
        {
            Contract.Requires(dataPointComponentType == DataType.Float);

            var dataPointComponent = new DataPointComponent<float>(dataPointComponentValue, DataType.Float);
            return dataPointComponent;
        }

        public static DataPointComponent<double> CreateDataPointComponent(double dataPointComponentValue, DataType dataPointComponentType)
        {
            Contract.Requires(dataPointComponentType == DataType.Float);

            var dataPointComponent = new DataPointComponent<double>(dataPointComponentValue, DataType.Float);
            return dataPointComponent;
        }

        public static DataPointComponent CreateDataPointComponent(object value, DataType type)
        {
            switch (type)
            {
                // None is treated as String, so the value is converted to a string and tagged
                // String.
                case DataType.None:
                case DataType.String:
                    return CreateDataPointComponent(NaConvert.Convert<string>(value), DataType.String);
                case DataType.Date:
                case DataType.DateTime:
                    return CreateDataPointComponent(NaConvert.Convert<DateTime>(value), type);
                case DataType.Int:
                    // Int values become int, never long, through this path.
                    return CreateDataPointComponent(NaConvert.Convert<int>(value), type);
                case DataType.Float:
                    return CreateDataPointComponent(NaConvert.Convert<double>(value), DataType.Float);
                // Any other DataType value throws.
                default:
                    throw new ArgumentOutOfRangeException("type");
            }
        }

        public static DataPointComponent CreateDataPointComponent(object value, AddFlags type)
        {
            var dataType = DataType.None;

            // Scans every DataType value for the one whose FdsChartAddFlagAttribute holds this
            // flag. If several match, the last one wins. With no match the type stays None, and
            // the value is built as a string.
            foreach (var enumValue in typeof(DataType).EnumAsEnumerable<DataType>())
            {
                var attribute = enumValue.GetAttribute<FdsChartAddFlagAttribute>();
                if (attribute.Flag == type)
                {
                    dataType = enumValue;
                }
            }

            return CreateDataPointComponent(value, dataType);
        }
    }
}
