/*
 * Wraps a chart's root XML element and exposes its attributes, properties, data entries, series
 * and plots as sequences of wrapper objects. Getters create new wrappers lazily on each
 * enumeration, and setters unwrap the given objects back into element lists. DataPrioritized
 * orders data entries so that an entry comes after the entries named in its ChildIds.
 */
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System.Linq;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Utilities;


namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
    public class ChartDocument : IcsObject<FdsChartElement>
    {
        internal ChartDocument(FdsChartElement xmlElement)
            : base(xmlElement)
        { }

        public ChartDocument()
            : this(new FdsChartElement())
        { }

        public IEnumerable<string> Attributes
        {
            get { return this.XmlElement.FdsAttributes.ToStrings(); }
            set { this.XmlElement.FdsAttributes = value.ToXStrings(); }
        }

        public IEnumerable<string> AppAttributes
        {
            get { return this.XmlElement.FdsAppAttributes.ToStrings(); }
            set { this.XmlElement.FdsAppAttributes = value.ToXStrings(); }
        }
        /// <summary>
        /// Gets or sets the properties by wrapping the underlying xml properties in the wrapper AlvatecProperty class
        /// If the retrieved xml properties object is null an empty enumerable is retrieved
        /// </summary>
        public IEnumerable<AlvatecProperty> Properties
        {
            get
            {
                return this.XmlElement.FdsProperties != null ?
                    this.XmlElement.FdsProperties.Select(e => new AlvatecProperty(e)) :
                    new List<AlvatecProperty>();
            }
            set { this.XmlElement.FdsProperties = IcsObject<FdsPropertyElement>.Unwrap(value); }
        }
        /// <summary>
        /// Each enumeration creates new ChartData wrappers around the same elements, so edits made
        /// through them reach the document but the wrapper instances are not kept.
        /// </summary>
        public IEnumerable<ChartData> Data
        {
            get
            {                   
                    return this.XmlElement.Data != null ?
                    this.XmlElement.Data.Select(e => new ChartData(e)) :
                    new List<ChartData>();
            }
            set { this.XmlElement.Data = IcsObject<FdsDataElement>.Unwrap(value); }
        }
        public IEnumerable<Series> Series
        {
            get
            {
                return this.XmlElement.Series != null ?
                    this.XmlElement.Series.Select(e => new Series(e)) :
                    new List<Series>();
            }
            set { this.XmlElement.Series = IcsObject<FdsSeriesElement>.Unwrap(value); }
        }
        public IEnumerable<Plot> Plots
        {
            get
            {
                return this.XmlElement.Plots != null ?
                    this.XmlElement.Plots.Select(e => new Plot(e)) :
                    new List<Plot>();
            }
            set { this.XmlElement.Plots = IcsObject<FdsPlotElement>.Unwrap(value); }
        }

        /// <summary>
        /// The Data sequence is copied into a linked list once, when enumeration begins. An entry
        /// is ready when every one of its ChildIds is either unknown or already yielded; an empty
        /// ChildIds list is always ready.
        /// </summary>
        public IEnumerable<ChartData> DataPrioritized
        {
            get
            {
                var list = new LinkedList<ChartData>(this.Data);
                // find the independent ids
                var added = new Dictionary<string, bool>();
                foreach (var d in list)
                {
                    added[d.Id] = false;
                }
                bool addedIndependent = true;
                // Removing a node clears its Next, so each pass yields at most the first ready
                // entry and then starts again from the front. Example: A with child B, then B with
                // none, then C with unknown child X gives B, then A, then C.
                while (list.Count > 0 && addedIndependent)
                {
                    addedIndependent = false;
                    var current = list.First;
                    while (current != null)
                    {
                        var d = current.Value;
                        if (d.ChildIds.All(s => !added.ContainsKey(s) || added[s]))
                        {
                            added[d.Id] = true;
                            list.Remove(current);
                            addedIndependent = true;
                            yield return d;
                        }
                        current = current.Next;
                    }
                }

                // Entries that never become ready, such as those in a dependency cycle, are
                // yielded last in their original order.
                foreach (var d in list)
                {
                    yield return d;
                }
            }
        }

        /// <summary>
        /// Narrows the base clone to ChartDocument, which relies on the base returning the same
        /// runtime type.
        /// </summary>
        public new ChartDocument Clone()
        {
            return (ChartDocument)base.Clone();
        }
    }
}
