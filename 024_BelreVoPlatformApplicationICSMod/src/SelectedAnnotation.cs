/*
 * Models an annotation a user selects, with its colors, marker and text sizes, filter list and
 * checkboxes, along with a small name/checked pair type for those checkboxes. The public
 * constructors chain to one core constructor, which reads per-id defaults from the static resource
 * manager's annotation list; the longer overloads then overwrite colors, sizes, marker type and
 * text. Checks and Filter turn the checkbox and filter state into text joined by '|' and '&'.
 * Custom ISerializable methods write and read the same fields under fixed keys, with colors stored
 * as strings.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Runtime.Serialization;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.Utilities;
using Colors = System.Windows.Media.Colors;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// This class is used to store a checkbox's name and whether or not it's checked
    /// This was originally in an Object[] but the value is unboxed (I think) which makes
    /// the number 1 get interpretted as a boolean, which means it would always initialize checked
    /// </summary>
    [Serializable]
    public class CheckBox : IEquatable<CheckBox>
    {
        private CheckBox()
        {
        }

        /// <summary>
        /// This class is used to store a checkbox's name and whether or not it's checked
        /// </summary>
        public CheckBox(string name, bool value)
        {
            Name = name;
            Value = value;
        }

        public bool Value { get; set; }

        public string Name { get; set; }

        /// <summary>
        /// Two checkboxes are equal when both the checked state and the name match, with names
        /// compared ordinally; a null name matches only another null name.
        /// </summary>
        public bool Equals(CheckBox other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            return Value == other.Value && string.Equals(Name, other.Name);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }

    /// <summary>
    /// The purpose of this class was the following:
    ///     In FDSChart 3.9.6 the ToString functionality is being deprecated. We want to essentially reimplement the ToString function
    ///     that we were using earlier combined with the computations from the FDSChart side as FDSChart team is not going to provide
    ///     that to us.
    ///     Also, note that we want to be able to make this class serializable since we will be storing it to file once the user enters
    ///     list of Selected Annotations.
    ///     This is the reason for the different methods that we define in this class and in the SelectedAnnotationList.
    /// </summary>
    [Serializable]
    public class SelectedAnnotation : ISerializable, IEquatable<SelectedAnnotation>
    {
        /// <summary>
        /// Holds the filter text. An empty string means the Filter getter must build it from
        /// Filters, while null is returned as is.
        /// </summary>
        private string _filter;

        public Color AnnotColor { get; set; }

        public Color TextColor { get; set; }

        public int AnnotID { get; set; }

        public ObservableCollection<Filter> Filters { get; set; }

        public int TextSize { get; set; }

        public string Text { get; set; }

        public int MarkerIndexSize { get; set; }

        public int TextIndexSize { get; set; }

        public int MarkerType { get; set; }

        public List<string> Arguments { get; set; }

        public bool Filterable { get; set; }

        public bool Tooltipable { get; set; }

        public List<CheckBox> Checkboxes { get; set; }

        public List<FilterInfo> TypeFilter { get; set; }

        /// <summary>
        /// Joins the names of unchecked boxes with '|', in reverse list order because each step
        /// puts the newer name first: unchecked A, B, C give "C|B|A". A later empty or null name is
        /// skipped, and no unchecked boxes give an empty string.
        /// </summary>
        public string Checks
        {
            get
            {
                return (Checkboxes.Count(a => !a.Value) < 1)
                           ? ""
                           : Checkboxes.Where(a => !a.Value).Select(a => a.Name).Aggregate((a, b) =>
                           {
                               return string.IsNullOrEmpty(b) ? a : b + "|" + a;
                           });
            }
        }

        /// <summary>
        /// Packs the annotation color as blue in bits 16-23, green in 8-15 and red in 0-7, with no
        /// alpha: R=0x12, G=0x34, B=0x56 gives 0x563412.
        /// </summary>
        public int ColorAsInt
        {
            get { return ((AnnotColor.B << 16) + (AnnotColor.G << 8) + AnnotColor.R); }
        }

        /// <summary>
        /// Same packing as ColorAsInt, for the text color.
        /// </summary>
        public int TextColorAsInt
        {
            get { return ((TextColor.B << 16) + (TextColor.G << 8) + TextColor.R); }
        }

        /// <summary>
        /// Scales the marker size index by 3, so index 2 gives 6.
        /// </summary>
        public int MarkerDeltaSize
        {
            get { return (MarkerIndexSize*3); }
        }

        public int TextDeltaSize
        {
            get { return (TextIndexSize*3); }
        }

        public string Filter
        {
            get
            {
                // Text is built only when the cached value is empty and is then kept, so later
                // changes to Filters are not reflected until Filter is set back to an empty
                // string.
                if (_filter == "")
                {
                    _filter = "";
                    // With two or more filters the terms are joined by " & " and wrapped in
                    // parentheses, e.g. "(f1 & f2)"; one filter gives just its own text, and none
                    // leaves the text empty.
                    if (Filters.Count > 1)
                    {
                        _filter += "(" + Filters[0].ToFilter();
                    }
                    else if (Filters.Count > 0)
                    {
                        _filter += Filters[0].ToFilter();
                    }
                    foreach (Filter filter in Filters.Skip(1))
                    {
                        _filter += " & " + filter.ToFilter();
                    }
                    if (Filters.Count > 1)
                    {
                        _filter += ")";
                    }
                }

                return _filter;
            }
            set { _filter = value; }
        }

        /// <summary>
        /// The filter list is copied into a new observable collection before the filter text is
        /// set, so an empty filter argument is later built from that list. Defaults, the filterable
        /// and tooltipable flags, the type filter and the checkbox names are all looked up by
        /// annotation id, and every default checkbox starts checked.
        /// </summary>
        public SelectedAnnotation(int annotID, List<Filter> filters, string filter, string checks,
            List<string> arguments, IStaticResourceManager staticResourceManager)
        {
            Contract.Requires(staticResourceManager != null);
            AnnotID = annotID;
            Filters = new ObservableCollection<Filter>();
            filters.ForEach(a => Filters.Add(a));
            Filter = filter;
            Arguments = arguments;
            setDefaults(staticResourceManager.AnnotationList.getAttributes[annotID]);
            Filterable = staticResourceManager.AnnotationList.filterable[annotID];
            Tooltipable = staticResourceManager.AnnotationList.tooltipable[annotID];
            TypeFilter = staticResourceManager.AnnotationList.toFilter[annotID].ToList();
            Checkboxes =
                staticResourceManager.AnnotationList.getCheckboxes[annotID].Select(a => new CheckBox(a, true)).ToList
                    ();
            // Each non-empty name in the pipe-separated checks string replaces any box of the same
            // name with an unchecked one appended at the end. Names not among the defaults are
            // added too, and a repeated name yields a single box.
            checks.Split('|').Where(a => !a.Equals("")).ToList().ForEach(a =>
            {
                Checkboxes.RemoveAll(b => b.Name.Equals(a));
                Checkboxes.Add(new CheckBox(a, false));
            });
        }

        public SelectedAnnotation(int annotID, List<Filter> filters, string filter, string checks, int col, int fcol,
            int pSize, int fSize, int markerType, string text, List<string> arguments,
            IStaticResourceManager staticResourceManager)
            : this(annotID, filters, filter, checks, arguments, staticResourceManager)
        {

            // These assignments run after the core constructor, so they overwrite the colors,
            // marker type and text that setDefaults chose; int colors go through intToColor.
            AnnotColor = intToColor(col);
            TextColor = intToColor(fcol);
            MarkerIndexSize = pSize;
            TextIndexSize = fSize;
            MarkerType = markerType;
            Text = text;
        }

        public SelectedAnnotation(int annotID, List<Filter> filters, string filter, string checks, Color col,
            Color fcol,
            int psize, int fsize, int markerType, string text, List<string> arguments,
            IStaticResourceManager staticResourceManager)
            : this(annotID, filters, filter, checks, arguments, staticResourceManager)
        {
            AnnotColor = col;
            TextColor = fcol;
            MarkerIndexSize = psize;
            TextIndexSize = fsize;
            MarkerType = markerType;
            Text = text;
        }

        /// <summary>
        /// Starts with no filters, empty filter text and no unchecked names, so every box keeps its
        /// default checked state.
        /// </summary>
        public SelectedAnnotation(int annotID, List<string> arguments, IStaticResourceManager staticResourceManager)
            : this(annotID, new List<Filter>(), "", "", arguments, staticResourceManager)
        {
        }

        public SelectedAnnotation(int annotID, bool resetOFDB, List<string> arguments,
            IStaticResourceManager staticResourceManager)
            : this(annotID, new List<Filter>(), "", "", arguments, staticResourceManager)
        {
            // When set, the type filter and checkboxes are replaced by the annotation list's
            // default versions, again all checked.
            if (resetOFDB)
            {
                TypeFilter = staticResourceManager.AnnotationList.getDefaultToFilter[annotID].ToList();
                Checkboxes =
                    staticResourceManager.AnnotationList.getDefaultCheckboxes[annotID].Select(a => new CheckBox(a, true))
                        .ToList();
            }
        }

        private SelectedAnnotation()
        {
        }

        /// <summary>
        /// Reads back the values that GetObjectData writes, under the same keys. Colors are parsed
        /// from their string form with ColorConverter, and Filter is read last, after Filters; a
        /// saved empty filter text is rebuilt from the restored Filters on first read.
        /// </summary>
        protected SelectedAnnotation(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
                throw new ArgumentNullException("info");

            AnnotColor = (Color) ColorConverter.ConvertFromString(info.GetString("AnnotColor"));
            TextColor = (Color) ColorConverter.ConvertFromString(info.GetString("TextColor"));
            AnnotID = (int) info.GetValue("AnnotID", typeof (int));
            Filters = (ObservableCollection<Filter>) info.GetValue("Filters", typeof (ObservableCollection<Filter>));
            TextSize = (int) info.GetValue("TextSize", typeof (int));
            Text = (string) info.GetValue("Text", typeof (string));
            MarkerIndexSize = (int) info.GetValue("MarkerIndexSize", typeof (int));
            TextIndexSize = (int) info.GetValue("TextIndexSize", typeof (int));
            MarkerType = (int) info.GetValue("MarkerType", typeof (int));
            Arguments = (List<string>) info.GetValue("Arguments", typeof (List<string>));
            Filterable = (bool) info.GetValue("Filterable", typeof (bool));
            Tooltipable = (bool) info.GetValue("Tooltipable", typeof (bool));
            Checkboxes = (List<CheckBox>) info.GetValue("Checkboxes", typeof (List<CheckBox>));
            TypeFilter = (List<FilterInfo>) info.GetValue("TypeFilter", typeof (List<FilterInfo>));
            Filter = (string) info.GetValue("Filter", typeof (string));
        }

        /// <summary>
        /// Colors are written in their string form. Filter is written through its getter, so the
        /// built filter text is saved rather than an empty placeholder.
        /// </summary>
        public virtual void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            Contract.Requires(info != null);
            if (info == null)
                throw new ArgumentNullException("info");

            info.AddValue("AnnotColor", AnnotColor.ToString());
            info.AddValue("TextColor", TextColor.ToString());
            info.AddValue("AnnotID", AnnotID);
            info.AddValue("Filters", Filters);
            info.AddValue("TextSize", TextSize);
            info.AddValue("Text", Text);
            info.AddValue("MarkerIndexSize", MarkerIndexSize);
            info.AddValue("TextIndexSize", TextIndexSize);
            info.AddValue("MarkerType", MarkerType);
            info.AddValue("Arguments", Arguments);
            info.AddValue("Filterable", Filterable);
            info.AddValue("Tooltipable", Tooltipable);
            info.AddValue("Checkboxes", Checkboxes);
            info.AddValue("TypeFilter", TypeFilter);
            info.AddValue("Filter", Filter);
        }

        /// <summary>
        /// Fills colors, marker text and marker style from attribute strings, falling back to
        /// white, black, empty text and style 0 when a key is missing. Color and style values are
        /// parsed with Convert.ToInt32, so a non-numeric value throws FormatException.
        /// </summary>
        public void setDefaults(Dictionary<string, string> dict)
        {
            if (dict.ContainsKey("SeriesColor"))
            {
                int htmlColor = Convert.ToInt32(dict["SeriesColor"]);
                AnnotColor = intToColor(htmlColor);
            }
            else
            {
                AnnotColor = Colors.White;
            }
            if (dict.ContainsKey("SeriesMarkerFontColor"))
            {
                int textColor = Convert.ToInt32(dict["SeriesMarkerFontColor"]);
                TextColor = intToColor(textColor);
            }
            else
            {
                TextColor = Colors.Black;
            }
            if (dict.ContainsKey("SeriesMarkerText"))
            {
                Text = dict["SeriesMarkerText"];
            }
            else
            {
                Text = "";
            }
            if (dict.ContainsKey("SeriesMarkerStyle"))
            {
                MarkerType = Convert.ToInt32(dict["SeriesMarkerStyle"]);
            }
            else
            {
                MarkerType = 0;
            }
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (ReferenceEquals(this, obj))
            {
                return true;
            }
            // Only objects of exactly the same runtime type go on to the field-by-field
            // comparison.
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((SelectedAnnotation) obj);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// Converts a packed color value through FdsChartUtilities; both the int constructor and
        /// setDefaults go through here.
        /// </summary>
        public static Color intToColor(int color)
        {
            return FdsChartUtilities.FdsChartAttributeValueToColor(color);
        }

        /// <summary>
        /// Equal when every field matches, with the lists compared element by element and in order
        /// through SequenceEqual; checkboxes compare through CheckBox.Equals.
        /// </summary>
        public bool Equals(SelectedAnnotation other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            // Compares through the Filter property, so equality may rebuild empty filter text.
            return string.Equals(Filter, other.Filter) && AnnotColor.Equals(other.AnnotColor)
                   && TextColor.Equals(other.TextColor) && AnnotID == other.AnnotID && Filters.SequenceEqual(other.Filters)
                   && TextSize == other.TextSize && string.Equals(Text, other.Text)
                   && MarkerIndexSize == other.MarkerIndexSize && TextIndexSize == other.TextIndexSize
                   && MarkerType == other.MarkerType && Arguments.SequenceEqual(other.Arguments)
                   && Filterable == other.Filterable && Tooltipable == other.Tooltipable
                   && Checkboxes.SequenceEqual(other.Checkboxes) && TypeFilter.SequenceEqual(other.TypeFilter);
        }
    }
}
