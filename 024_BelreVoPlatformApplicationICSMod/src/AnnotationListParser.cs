/*
 * Loads the catalogue of chart annotations from three FQL replies when the object is built, then
 * serves lookups over it. fetch_and_process sends the list, attribute and checkbox calls as one
 * group and parses each XML reply into AnnotationInfo entries keyed 0, 1, 2… in list order. The
 * attribute and checkbox replies are matched to those keys by position. The constructor then keeps
 * a copy with its own lists as defaults. updateAnnotation later refetches one annotation's
 * checkboxes and filters, and the expression-bodied properties rebuild dictionaries from the
 * current annotations on every read.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using System.Threading;

namespace BelreVo.Platform.Application.ICS.Model
{
  // parses annotation list in FQL and holds what we need to grab on request
  public class AnnotationListParser
  {
    // FQL Calls used to obtain all of the necessary annotation information
    private const string _fqlCall = "FDSCHART_ANNOTATION_LIST2";
    private const string _fqlCallAttr = "FDSCHART_ANNOTATION_ATTRIBUTES2";
    private const string _fqlCallBoxes = "FDSCHART_ANNOTATION_CHECKBOXES2";
    private const string _fqlCallBoxesSingle = "FDSCHART_ANNOTATION_CHECKBOX2";
    private const string _fqlCallFiltersSingle = "FDSCHART_ANNOTATION_FILTER2";
    /// <summary>
    /// Set by the constructor and used only by updateAnnotation; the initial fetch is given the
    /// fetcher as a parameter, so it does not depend on this field.
    /// </summary>
    private readonly IHistoricalFetcher _fqlFetcher;
    

    // Dictionary of all annotations, any extra information needed for an indiviudal annotation is indexed from
    // dictionary element with the same name
    private SortedDictionary<int, AnnotationInfo> annotations { get; set; }

    // Default Dictionary of all annotations - ensures that reset Data Items can always reset back to defaults
    private SortedDictionary<int, AnnotationInfo> defaultAnnotations { get; set; }

    // Convenience dictionaries
    private Dictionary<int, bool> plot => annotations.ToDictionary(a => a.Key, a => a.Value.plot);   //true: is plotted, false: on indicator bar
    /// <summary>
    /// Each of these properties builds a new dictionary from annotations on every read, so edits to
    /// the returned dictionary are not kept; list and dictionary values inside it are the same
    /// objects that annotations holds.
    /// </summary>
    public Dictionary<int, string> toName => annotations.ToDictionary(a => a.Key, a => a.Value.Name);
    public Dictionary<int, string> toFriendly => annotations.ToDictionary(a => a.Key, a => a.Value.FriendlyName);
    public Dictionary<int, string> toPath => annotations.ToDictionary(a => a.Key, a => a.Value.Path);
    public Dictionary<int, List<FilterInfo>> toFilter => annotations.ToDictionary(a => a.Key, a => a.Value.Filters);
    public Dictionary<int, Dictionary<string, string>> getAttributes => annotations.ToDictionary(a => a.Key, a => a.Value.Attributes);
    public Dictionary<int, List<string>> getCheckboxes => annotations.ToDictionary(a => a.Key, a => a.Value.Checkboxes);
    public Dictionary<int, bool> filterable => annotations.ToDictionary(a => a.Key, a => a.Value.Filterable);
    public Dictionary<int, bool> tooltipable => annotations.ToDictionary(a => a.Key, a => a.Value.Tooltipable);
    /// <summary>
    /// These read from defaultAnnotations, whose lists were copied in the constructor, so
    /// updateAnnotation clearing the live lists leaves them unchanged.
    /// </summary>
    public Dictionary<int, List<FilterInfo>> getDefaultToFilter => defaultAnnotations.ToDictionary(a => a.Key, a => a.Value.Filters);
    public Dictionary<int, List<string>> getDefaultCheckboxes => defaultAnnotations.ToDictionary(a => a.Key, a => a.Value.Checkboxes);
    
    // formally toSeries - name is description of return value
    public SortedDictionary<int, string> seriesToPath => new SortedDictionary<int, string>(toPath.Where(p=> !plot[p.Key]).ToDictionary(p => p.Key, p => p.Value));
    /// <summary>
    /// Splits entries by the plot flag: if entry 0 has plot true and entry 1 has plot false,
    /// plotToPath holds only key 0 and seriesToPath holds only key 1.
    /// </summary>
    public SortedDictionary<int, string> plotToPath => new SortedDictionary<int, string>(toPath.Where(p => plot[p.Key]).ToDictionary(p => p.Key, p => p.Value));
    public SortedDictionary<int, string> seriesToName => new SortedDictionary<int, string>(toName.Where(p => !plot[p.Key]).ToDictionary(p => p.Key, p => p.Value));
    public SortedDictionary<int, string> seriesToFriendly => new SortedDictionary<int, string>(toFriendly.Where(p => !plot[p.Key]).ToDictionary(p => p.Key, p => p.Value));

    // constants
    public const string PortfolioText = "PORTFOLIOTEXT";
    public const string OFDBtext = "OFDBTEXT";

    // Various annotation methods
    public bool IsAnnotationPortfolio(int annotationId)
    {
      // Throws KeyNotFoundException for an id that is not a key; keys run from 0 to count minus
      // one.
      string annotationName = this.toName[annotationId];
      return annotationName.Equals(AnnotationListParser.PortfolioText) || annotationName.Equals("PORTFOLIOSYMBOL");
    }

    public bool IsAnnotationOFDB(int annotationId)
    {
      string annotationName = this.toName[annotationId];
      // The last test calls IsAnnotationPortfolio, so portfolio annotations also count as OFDB.
      return annotationName.Equals(AnnotationListParser.OFDBtext) || annotationName.Equals("OFDBSYMBOL") || this.IsAnnotationPortfolio(annotationId);
    }

    public bool IsAnnotationIRN(int annotationId)
    {
      string annotationName = this.toName[annotationId];
      return annotationName.Equals("INTERNALRESEARCHNOTESTEXT") || annotationName.Equals("INTERNALRESEARCHNOTES");
    }


    // constructor takes the fetcher used to run the FQL calls
    public AnnotationListParser(IHistoricalFetcher fqlFetcher)
    {
      annotations = new SortedDictionary<int, AnnotationInfo>();

      // fetches all of the available annotations and their FQL calls
      fetch_and_process(fqlFetcher);
      // Assigned only after the fetch has finished.
      _fqlFetcher = fqlFetcher;
      // Create a deep copy to save default values (i.e for reset functionality)
      defaultAnnotations = new SortedDictionary<int, AnnotationInfo>( 
          annotations.ToDictionary(index => index.Key, 
            index => new AnnotationInfo()
                       {
                        plot = index.Value.plot,
                        Name = index.Value.Name,
                        FriendlyName = index.Value.FriendlyName,
                        Path = index.Value.Path,
                        Filters = new List<FilterInfo>(index.Value.Filters),
                        Attributes = new Dictionary<string, string>(index.Value.Attributes),
                        Checkboxes = new List<string>(index.Value.Checkboxes),
                        Filterable = index.Value.Filterable,
                        Tooltipable = index.Value.Tooltipable
                       }));
    }

    // Update Checkboxes and Filters of a specified annotation, then update the value of the AnnotationInfo object
    public void updateAnnotation(int annot, string arg1, string arg2)
    {
      // Both calls quote the stored upper-cased name and the two arguments, e.g. PORTFOLIOTEXT
      // with a and b gives FDSCHART_ANNOTATION_CHECKBOX2('PORTFOLIOTEXT','a','b');.
      string fqlCallBoxesSingle = _fqlCallBoxesSingle + "('" + toName[annot] + "','" + arg1 + "','" + arg2 + "');";
      string fqlCallFiltersSingle = _fqlCallFiltersSingle + "('" + toName[annot] + "','" + arg1 + "','" + arg2 + "');";

      var group = new FqlGroup();
      group.AddRequest(new FqlRequest("", fqlCallBoxesSingle));
      group.AddRequest(new FqlRequest("", fqlCallFiltersSingle));
      // One Execute runs both requests; each result is then looked up with a request built from
      // the same call text.
      _fqlFetcher.Execute(group, default(CancellationToken));

      string xmlString = group.GetResult(new FqlRequest("", fqlCallBoxesSingle)).FirstOrDefault().ToString();
      // AnnotationInfo is a value type, so this is a copy. Its Checkboxes and Filters fields still
      // point to the lists stored in annotations, so the clearing and adding below change the
      // stored entry without a write-back.
      var annotation = annotations[annot];                  // .Value to access struct

      if (!String.IsNullOrEmpty(xmlString))
      {
        var doc = new XmlDocument();
        try
        {
          doc.LoadXml(xmlString);
        }
        catch (Exception)
        {
          // A malformed checkbox reply ends the method here, so the filter reply is not read
          // either.
          return;
        }

        XmlNode parentnode = doc.SelectSingleNode("/AvaliableCheckboxes");  // get heading
        // Cleared only after the reply has parsed, so an empty or malformed reply leaves the old
        // checkboxes in place.
        annotation.Checkboxes.Clear();                                      // .. change just the checkboxes though keep everything else

        foreach (XmlNode childnode in parentnode.ChildNodes)              // loop over options within checkboxes
        {
          if (childnode.NodeType == XmlNodeType.Element)                  // if a valid node
          {
            XmlElement e = childnode as XmlElement;
            annotation.Checkboxes.Add(e.InnerText);                 // .. add the option to the checkbox
          }
        }
      }

      xmlString = group.GetResult(new FqlRequest("", fqlCallFiltersSingle)).FirstOrDefault().ToString();

      if (!String.IsNullOrEmpty(xmlString))
      {
        var doc = new XmlDocument();
        try
        {
          doc.LoadXml(xmlString);
        }
        catch (Exception)
        {
          return;
        }

        XmlNode parentnode = doc.SelectSingleNode("/AvaliableFilters");   // similar to above
        // Same rule as the checkboxes: the old filters stay if the reply is empty or malformed.
        annotation.Filters.Clear();                                       // .. clear to set afterwards 

        foreach (XmlNode childnode in parentnode.ChildNodes)              // check the child node?
        {
          if (childnode.NodeType == XmlNodeType.Element)
          {
            XmlElement e = childnode as XmlElement;
            FilterInfo filter = default(FilterInfo);
            // Built the same way as at load: the upper-cased name, the friendly name and the type
            // from the element's attributes.
            filter.Name = e.GetAttribute("name").ToUpper(CultureInfo.InvariantCulture);    // generate filter               
            filter.FriendlyName = e.GetAttribute("friendly_name");
            filter.Type = e.GetAttribute("type");
            annotation.Filters.Add(filter);                          // .. then the filter
          }
        }
      }
    }


    // Fetches and Process Information on each Annotation Object
    private void fetch_and_process(IHistoricalFetcher fqlFetcher)
    {
      // All three calls go in one group and one Execute. The replies are read in the order list,
      // attributes, checkboxes, because the later two fill entries that the list reply creates.
      var group = new FqlGroup();
      group.AddRequest(new FqlRequest("", _fqlCall));
      group.AddRequest(new FqlRequest("", _fqlCallAttr));
      group.AddRequest(new FqlRequest("", _fqlCallBoxes));
      fqlFetcher.Execute(group, default(CancellationToken));
        string xmlString = group.GetResult(new FqlRequest("", _fqlCall)).FirstOrDefault().ToString();
        if (!String.IsNullOrEmpty(xmlString))
        {
          var doc = new XmlDocument();
          try
          {
            doc.LoadXml(xmlString);
          }
          catch (Exception)
          {
            // If the list reply is not valid XML, nothing is added and the attribute and checkbox
            // replies are skipped as well.
            return;
          }

          XmlNodeList annotationslist = doc.SelectNodes("/AvaliableAnnotations/Annotation");
          // i counts only element nodes, giving keys 0, 1, 2… in document order; the attribute and
          // checkbox loops count the same way.
          int i = 0;
          foreach (XmlNode annot in annotationslist)
          {
            if (annot.NodeType == XmlNodeType.Element)
            {
              AnnotationInfo annotattions = default(AnnotationInfo);
              // Empty until the attribute and checkbox replies fill them, which may not happen.
              annotattions.Attributes = new Dictionary<string, string>();
              annotattions.Checkboxes = new List<string>();
              XmlElement e = annot as XmlElement;

              annotattions.Name = e.GetAttribute("name").ToUpper(CultureInfo.InvariantCulture);
              annotattions.FriendlyName = e.GetAttribute("friendly_name");
              annotattions.Path = e.GetAttribute("path");

              try
              {
                // Convert.ToBoolean accepts true or false in any letter case. A missing attribute
                // comes back as an empty string, which throws FormatException and so falls to
                // false.
                annotattions.plot = Convert.ToBoolean(e.GetAttribute("plotlevel"));
              }
              catch (FormatException)
              {
                annotattions.plot = false;
              }

              try
              {
                annotattions.Tooltipable = Convert.ToBoolean(e.GetAttribute("checkSection"));
              }
              catch (FormatException)
              {
                annotattions.Tooltipable = false;
              }

              try
              {
                annotattions.Filterable = Convert.ToBoolean(e.GetAttribute("filterSection"));
              }
              catch (FormatException)
              {
                annotattions.Filterable = false;
              }

              var filters = new List<FilterInfo>();
              // Each element child of an Annotation element becomes one filter, with its name
              // upper-cased in the invariant culture.
              foreach (XmlNode filternode in annot.ChildNodes)
              {
                if (filternode.NodeType == XmlNodeType.Element)
                {
                  var x = filternode as XmlElement;
                  var filter = new FilterInfo();
                  filter.Name = x.GetAttribute("name").ToUpper(CultureInfo.InvariantCulture);
                  filter.FriendlyName = x.GetAttribute("friendly_name");
                  filter.Type = x.GetAttribute("type");
                  filters.Add(filter);
                }
              }

              // If the filter is IRN Custom Fields, then fetch all available strings from IRN and add as filters
              if (annotattions.Name == "INTERNALRESEARCHNOTES" || annotattions.Name == "INTERNALRESEARCHNOTESTEXT")
              {
                // IRN annotations get extra filters from a JSON array. Each object's code becomes
                // the name FQL_ plus the code upper-cased, e.g. code abc gives FQL_ABC. Tokens
                // that are not objects are skipped.
                string irnCustomFields = General.IcsService.FetchIrnCustomFieldsProtocol.getIrnCustomFields();
                if (irnCustomFields != null)
                {
                  var irnCustomFieldsArray = Newtonsoft.Json.Linq.JArray.Parse(irnCustomFields);
                  foreach (var token in irnCustomFieldsArray)
                  {
                    var x = token as Newtonsoft.Json.Linq.JObject;
                    if (x != null)
                    {
                      try
                      {
                        var filter = new FilterInfo();
                        string name  = Convert.ToString(x["code"]).ToUpper();
                        filter.Name = "FQL_" + name;
                        filter.FriendlyName = Convert.ToString(x["name"]);
                        filter.Type = Convert.ToString(x["type"]);
                        filters.Add(filter);
                      }
                      // These lines were added in case no file is found/other parsing errors
                      // so that the annotation list firall does not fail and remains static to avoid the program breaking.
                      catch (Exception)
                      {
                        // Any exception while building one of these filters returns from the whole
                        // method. This annotation is then not added, and no later annotations,
                        // attributes or checkboxes are processed.
                        return;
                      }

                    }
                  }
                }
              }

              annotattions.Filters = filters;
              // Added only after all of its filters are collected; i advances once per element.
              annotations.Add(i++, annotattions);
            }
          }
        }

        // Attributes
        xmlString = group.GetResult(new FqlRequest("", _fqlCallAttr)).FirstOrDefault().ToString();
        if (!String.IsNullOrEmpty(xmlString))
        {
          var doc = new XmlDocument();
          try
          {
            doc.LoadXml(xmlString);
          }
          catch (Exception)
          {
            return;
          }

          XmlNodeList attlist = doc.SelectNodes("/AvaliableAnnotations/Annotation");
          int i = 0;
          foreach (XmlNode annot in attlist)
          {
            if (annot.NodeType == XmlNodeType.Element)
            {
              // Found by position, not by name, so the attribute reply has to list annotations in
              // the same order as the list reply.
              AnnotationInfo attr = annotations[i];
              var d = new Dictionary<string, string>();
              foreach (XmlNode node in annot.ChildNodes)
              {
                XmlElement e = node as XmlElement;
                // Expects text of the form key = value: for "color = red", j is 6, Substring(0, 5)
                // gives "color" and Substring(8) gives "red", which drops the space on each side
                // of the sign.
                int j = e.InnerText.IndexOf('=');
                string name = e.InnerText.Substring(0, j - 1);          // need to remove spaces for some reason
                string value = e.InnerText.Substring(j + 2);
                d.Add(name, value);
              }
              attr.Attributes = d;
              // attr is a copy of the struct, so it has to be stored back for the new Attributes
              // dictionary to be kept.
              annotations[i] = attr;
              ++i;
            }
          }
        }

        // Checkboxes
        xmlString = group.GetResult(new FqlRequest("", _fqlCallBoxes)).FirstOrDefault().ToString();
        if (!String.IsNullOrEmpty(xmlString))
        {
          var doc = new XmlDocument();
          try
          {
            doc.LoadXml(xmlString);
          }
          catch (Exception)
          {
            return;
          }

          XmlNodeList boxlist = doc.SelectNodes("/AvaliableAnnotations/Annotation");
          // loop over each annotation
          int i = 0;
          foreach (XmlNode boxes in boxlist)
          {
            if (boxes.NodeType == XmlNodeType.Element)
            {
              // Matched by position, the same way as the attributes.
              AnnotationInfo annot = annotations[i];
              var b = new List<string>();
              foreach (XmlNode node in boxes.ChildNodes)
              {
                XmlElement e = node as XmlElement;
                // The inner text of each child becomes one checkbox option.
                b.Add(e.InnerText);
              }
              annot.Checkboxes = b;
              // Stored back for the same reason as the attributes, because annot is a copy.
              annotations[i] = annot;
              ++i;
            }
          }
        }
    }

  }
} // end namespace
