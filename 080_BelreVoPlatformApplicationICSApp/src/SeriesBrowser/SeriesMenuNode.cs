/*
 * Base of the series menu tree. Each node has an observable Name and Path, and its Path is fixed
 * at construction from the parent's Path and Name joined with " :: ".
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;

namespace BelreVo.Platform.Application.ICS.Application.SeriesBrowser
{
    public abstract class SeriesMenuNode : ObservableObject
    {
        protected readonly ObservableProperty<string> _nodeName;
        protected readonly ObservableProperty<string> _path;
        private readonly SeriesMenuNode _parent;

        public SeriesMenuNode Parent
        {
            get { return _parent; }
        }

        public string Name
        {
            get { return _nodeName.Value; }
            set { _nodeName.Value = value; }
        }

        public string Path
        {
            get { return _path.Value; }
            set { _path.Value = value; }
        }

        protected SeriesMenuNode(SeriesMenuNode parent)
        {
            _parent = parent;

            // Both start empty, so a root node (null parent) keeps an empty Path.
            _nodeName = CreateProperty("Name", string.Empty);
            _path = CreateProperty("Path", string.Empty);

            if (parent != null)
            {
                // Example: a root named "Rates" has Path "", so its child gets " :: Rates". A
                // child named "US" under that child gets " :: Rates :: US". The Path is not
                // recomputed if the parent is renamed later.
                Path = string.Format("{0} :: {1}", parent.Path, parent.Name);
            }
        }
    }
}
