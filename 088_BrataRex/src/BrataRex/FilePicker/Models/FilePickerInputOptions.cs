/*
 * Plain option classes describing how the file picker is configured. FilePickerInputOptions is the
 * root and holds the entry location, the picker behaviour and the format of picked items. The
 * EnumMember attributes give the string each enum value is written as when a serializer honours
 * them. For example, SelectionMode.Multiple is written as "multiple" and
 * PickedItemMode.GraphDriveItemQuery as "graph-drive-item-query".
 */
namespace BrataRex.FilePicker.Models
{
    public class FilePickerInputOptions
    {
        public string BaseUrl { get; set; }

        /// <summary>
        /// FilePickerDialog sets this to null when it is given no default path.
        /// </summary>
        public string EntryLocationUrl { get; set; }

        public PickedItemsOptions PickedItemsOptions { get; set; }

        public OneDriveFilePickerInputOptions PickerOptions { get; set; }

    }

    public class PickedItemsOptions
    {
        public PickedItemMode Mode { get; set; }

        public GraphDriveItemQueryOptions GraphDriveItemQuery { get; set; }
    }

    public class GraphDriveItemQueryOptions
    {
        public string QueryParameters { get; set; }

        public string Path { get; set; }
    }

    /// <summary>
    /// FilePickerDialog uses GraphDriveItemQuery, paired with a $select string in
    /// GraphDriveItemQueryOptions.QueryParameters.
    /// </summary>
    public enum PickedItemMode
    {
        [System.Runtime.Serialization.EnumMember(Value = "default")]
        Default,

        [System.Runtime.Serialization.EnumMember(Value = "graph-drive-item-query")]
        GraphDriveItemQuery
    }


    public class OneDriveFilePickerInputOptions
    {
        public SearchConfiguration Search { get; set; }
        public SelectionConfiguration Selection { get; set; }
        public TypesAndSourcesConfiguration TypesAndSources { get; set; }
        public PickerCommandConfiguration Commands { get; set; }
    }

    public class PickerCommandConfiguration
    {
        public PickCommandConfiguration Pick { get; set; }
        public CloseCommandConfiguration Close { get; set; }
    }

    public class PickCommandConfiguration
    {
        public string Label { get; set; }
    }

    public class CloseCommandConfiguration
    {
        public string Label { get; set; }
    }

    public class TypesAndSourcesConfiguration
    {
        public SelectionType Mode { get; set; }

        /// <summary>
        /// Null means no extension filter. FilePickerDialog fills this by splitting a
        /// comma-separated string.
        /// </summary>
        public System.Collections.Generic.List<string> Filters { get; set; }

        public SelectionPivots Pivots { get; set; }
    }

    public class SelectionPivots
    {
        public bool Recent { get; set; }
        public bool OneDrive { get; set; }
        public bool SharedLibraries { get; set; }
    }

    public class SelectionConfiguration
    {
        public SelectionMode Mode { get; set; }
    }

    public class SearchConfiguration
    {
        public bool Enabled { get; set; }
    }

    /// <summary>
    /// FilePickerDialog chooses Single or Multiple from its multi-select flag.
    /// </summary>
    public enum SelectionMode
    {
        [System.Runtime.Serialization.EnumMember(Value = "single")]
        Single,

        [System.Runtime.Serialization.EnumMember(Value = "multiple")]
        Multiple,

        [System.Runtime.Serialization.EnumMember(Value = "pick")]
        Pick
    }

    /// <summary>
    /// FilePickerDialog maps ViewType None, Files and Folders to All, Files and Folders
    /// respectively.
    /// </summary>
    public enum SelectionType
    {
        [System.Runtime.Serialization.EnumMember(Value = "files")]
        Files,

        [System.Runtime.Serialization.EnumMember(Value = "folders")]
        Folders,

        [System.Runtime.Serialization.EnumMember(Value = "all")]
        All
    }
}
