using System;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes
{
    // Marker used on Where* classes to associate a member with an interop container
    [AttributeUsage(AttributeTargets.Method | AttributeTargets.Property)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropSchemaTypeAttribute : Attribute
    {
        public InteropSchemaTypeAttribute(Type schemaType) => SchemaType = schemaType;
        public Type SchemaType { get; }
    }

    // Marks methods that support indexed access to a collection
    [AttributeUsage(AttributeTargets.Method)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropIndexedAttribute : Attribute
    {
        public Type SchemaType { get; }
        public string CountMemberName { get; }

        /// <summary>
        /// PassContext and PassContextAs are parallel name lists; entries at the same position form
        /// a source and target pair.
        /// </summary>
        public string[]? PassContext { get; set; }
        public string[]? PassContextAs { get; set; }
        public string? PassSelf { get; set; }
        public string? PassIndex { get; set; }
        /// <summary>
        /// Added to the zero-based position before calling the collection; with 1, position 0
        /// reaches interop item 1 and position 4 reaches item 5.
        /// </summary>
        public int IndexOffset { get; set; } = 0; // e.g., 1 for 1-based interop collections

        /// <summary>
        /// countMemberName names the member that supplies the collection size, which bounds the
        /// indexes handed to the marked method.
        /// </summary>
        public InteropIndexedAttribute(Type schemaType, string countMemberName)
        {
            SchemaType = schemaType;
            CountMemberName = countMemberName;
        }
    }

    // Marks methods that provide collection enumeration (non-indexed API)
    [AttributeUsage(AttributeTargets.Method)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropCollectionAttribute : Attribute
    {
        public Type SchemaType { get; }

        public string[]? PassContext { get; set; }
        public string[]? PassContextAs { get; set; }
        public string? PassSelf { get; set; }
        public string? PassIndex { get; set; }

        /// <summary>
        /// Used for collections that are enumerated instead of indexed by count, so no count member
        /// or index offset is taken.
        /// </summary>
        public InteropCollectionAttribute(Type schemaType)
        {
            SchemaType = schemaType;
        }
    }

    // Marks methods that provide navigation to a single schema node (non-indexed API)
    [AttributeUsage(AttributeTargets.Method)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropNavigationAttribute : Attribute
    {
        public Type SchemaType { get; }

        public string[]? PassContext { get; set; }
        public string[]? PassContextAs { get; set; }
        public string? PassSelf { get; set; }

        /// <summary>
        /// Targets a single child node, so unlike the indexed and collection markers there is no
        /// PassIndex.
        /// </summary>
        public InteropNavigationAttribute(Type schemaType)
        {
            SchemaType = schemaType;
        }
    }

    // Marks a property allowed to immediately precede navigation to the indexed child
    [AttributeUsage(AttributeTargets.Property)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropContextAttribute : Attribute
    {
        /// <summary>
        /// Optional; when left null no reference type is recorded for the context property.
        /// </summary>
        public Type? ReferenceType { get; set; }
    }

    // Marks methods that provide grid indexed access (row/col)
    [AttributeUsage(AttributeTargets.Method)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropGridAttribute : Attribute
    {
        public Type SchemaType { get; }
        public InteropGridAttribute(Type schemaType)
        {
            SchemaType = schemaType;
        }
    }

    // Marks properties for like-tag axes for grid construction
    [AttributeUsage(AttributeTargets.Property)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropGridAxisAttribute : Attribute
    {
        public Type SchemaType { get; }
        public string CountMemberName { get; }
        /// <summary>
        /// Via, At and As default to empty strings rather than null, so readers can test for empty
        /// without a null check.
        /// </summary>
        public string Via { get; set; } = "";
        public string At { get; set; } = "";
        public string As { get; set; } = "";
        public InteropGridAxisAttribute(Type schemaType, string countMemberName)
        {
            SchemaType = schemaType;
            CountMemberName = countMemberName;
        }
    }

    /// <summary>
    /// Marks an interop definition with its schema and query state types.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropDefinitionAttribute : Attribute
    {
        /// <summary>
        /// The reflection metadata attached to this interop node.
        /// </summary>
        public Type SchemaType { get; }
        /// <summary>
        /// The full query state object corresponding to this interop node.
        /// </summary>
        public Type QueryType { get; }
        /// <summary>
        /// Links an interop definition class to both its schema type and the query type that
        /// selects its fields.
        /// </summary>
        public InteropDefinitionAttribute(Type schemaType, Type queryType)
        {
            SchemaType = schemaType;
            QueryType = queryType;
        }
    }

    /// <summary>
    /// Marks properties or methods that should not be reflected by query node generation.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method | AttributeTargets.Property)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropExcludeAttribute : Attribute
    {
    }

    /// <summary>
    /// Marks classes that should resolve the possible schema for receive from an interop type. 
    /// </summary>
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    [ExcludeFromCodeCoverage]
    internal sealed class InteropVariantAttribute : Attribute
    {
        public Type[] ElementTypes { get; }

        /// <summary>
        /// AllowMultiple is set on this attribute, so a class may carry several of these, each
        /// listing its own set of element types.
        /// </summary>
        public InteropVariantAttribute(params Type[] elementTypes)
        {
            ElementTypes = elementTypes;
        }
    }
}
