using System.Collections.Generic;

namespace ScriptBuilder.ComponentLibrary
{
    /// <summary>
    /// This class encapsulate a component item.
    /// </summary>
    public class ComponentInfo
    {
        private readonly string name;
        private readonly string type;
        private readonly Dictionary<string, string> properties = new Dictionary<string, string>();

        /// <summary>
        /// Build an object that identify a specific component
        /// </summary>
        /// 
        /// <param name="name">Human readable name of the component</param>
        /// 
        /// <param name="type">Canonic name of the component</param>
        public ComponentInfo(string name, string type)
        {
            this.name = name;
            this.type = type;
        }

        /// <summary>
        /// Gets a property of the component (component "friendly" name).
        /// </summary>
        public string Name
        {
            get { return name; }
        }

        /// <summary>
        /// Gets property of the component (component "canonic" name).
        /// </summary>
        public string Type
        {
            get { return type; }
        }

        /// <summary>
        /// Gets properties of the component.
        /// </summary>
        public Dictionary<string, string> Properties
        {
            get { return properties; }
        }

        /// <summary>
        /// Comparator allows us to sort based on Name, internal use only
        /// </summary>
        public static IComparer<ComponentInfo> SORT_BY_NAME = new SortByName();

        /// <summary>
        /// Comparator allows us to sort based on Name
        /// </summary>
        private class SortByName : IComparer<ComponentInfo>
        {
            public int Compare(ComponentInfo ci1, ComponentInfo ci2)
            {
                return ci1.Name.CompareTo(ci2.Name);
            }
        }
    }
}
