/*
 * Attribute classes that attach chart drawing metadata to fields. Each one may appear once per
 * field, is not inherited, and keeps its constructor argument in a read-only property, so code
 * that reflects over a field can read the value back.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General.Drawings
{
    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]    
    public sealed class AlvatecChartEventAttribute : Attribute
    {
        /// <summary>
        /// The event type is stored as given, so each tagged field maps to exactly one
        /// AlvatecChartEventType.
        /// </summary>
        public AlvatecChartEventAttribute(AlvatecChartEventType t)
        {
            _eventType = t;
        }
        public AlvatecChartEventType EventType
        {
            get { return _eventType; }
        }

        AlvatecChartEventType _eventType;
    }

    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]  
    public sealed class CursorNameAttribute : Attribute
    {
        public CursorNameAttribute(string name)
        {
            // A null name is stored as an empty string, so readers of CursorName never get null.
            this.CursorName = name ?? String.Empty;
        }

        public string CursorName { get; private set; }
    }

    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]  
    public sealed class DrawingDataClassAttribute : Attribute
    {
        public DrawingDataClassAttribute(string className)
        {
            // Declares the precondition that the class name is neither null nor empty. The value
            // is then stored unchanged.
            System.Diagnostics.Contracts.Contract.Requires(!String.IsNullOrEmpty(className));

            ClassName = className;
        }

        public string ClassName { get; private set; }
    }

    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]  
    public sealed class SupportsNonUniqueXValuesAttribute : Attribute
    {
        public SupportsNonUniqueXValuesAttribute(bool supported)
        {
            Suppported = supported;
        }

        public bool Suppported { get; private set; }
    }

    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]  
    public sealed class DataAssociationTypesAttribute : Attribute
    {
        /// <summary>
        /// DataAssociationTypes is stored as a single value, whatever combination the caller
        /// passes.
        /// </summary>
        public DataAssociationTypesAttribute(DataAssociationTypes types)
        {
            _types = types;
        }

        public DataAssociationTypes DataAssociationTypes
        {
            get { return _types; }
        }

        DataAssociationTypes _types;
    }

    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]  
    public sealed class PersistentAcrossChartsAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Field, AllowMultiple = false, Inherited = false)]
    public sealed class DrawAsRectAttribute : Attribute
    {
        public DrawAsRectAttribute(bool drawAsRect)
        {
            DrawAsRect = drawAsRect;
        }

        public bool DrawAsRect{ get; private set; }
    }
}
