/*
 * Builds a tree for binding from annotation ids mapped to slash-separated paths. Entries whose
 * path is empty or starts with '/' become leaves holding the friendly label for their id. The rest
 * are grouped by first segment, and each group becomes a child node built recursively from the
 * remaining path. Leaves come before group nodes in Children.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Data;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    public class PathToAnnotationVM : ObservableBase
    {
        public string Name { get; set; }
        public CompositeCollection Children { get; set; }
        
        public PathToAnnotationVM(String name, IDictionary<int, string> pathToString, IServiceProvider serviceProvider)
        {
            Name = name;
            Children = new CompositeCollection();

            // Groups entries by first path segment, keeping each id with the rest of its path.
            Dictionary<string, IDictionary<int, string>> temp = new Dictionary<string, IDictionary<int, string>>();

            foreach (var pair in pathToString)
            {
                String[] subpath = pair.Value.Split(new char[] { '/' });
                if (subpath.Count() == 0 || subpath[0].Equals(String.Empty))
                {
                    Children.Add(serviceProvider.GetServiceOrThrow<IStaticResourceManager>().AnnotationList.seriesToFriendly[pair.Key]);
                }
                else if (temp.ContainsKey(subpath[0]))
                {
                    if (pair.Value.Contains("/"))
                    {
                        // For example, id 5 at "Events/Earnings" is stored as 5 → "Earnings". The
                        // child "Events" then holds a node "Earnings", whose empty remaining path
                        // makes the label for 5 a leaf.
                        temp[subpath[0]].Add(new KeyValuePair<int, string>(pair.Key, pair.Value.Substring(subpath[0].Length + 1)));
                    }
                    else
                    {
                        // A single-segment path leaves an empty remainder, so the label becomes a
                        // leaf directly under that segment's node.
                        temp[subpath[0]].Add(new KeyValuePair<int, string>(pair.Key, pair.Value.Replace(subpath[0], "")));
                    }
                }
                else
                {
                    IDictionary<int, string> nextlevel = new Dictionary<int, string>();
                    if (pair.Value.Contains("/"))
                    {
                        nextlevel.Add(new KeyValuePair<int, string>(pair.Key, pair.Value.Substring(subpath[0].Length + 1)));
                    }
                    else
                    {
                        nextlevel.Add(new KeyValuePair<int, string>(pair.Key, pair.Value.Replace(subpath[0], "")));
                    }
                    temp.Add(subpath[0], nextlevel);
                }
            }

            foreach (var pair in temp)
            {
                Children.Add(new PathToAnnotationVM(pair.Key, pair.Value, serviceProvider));
            }
        }
    }
}
