using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml;
using System;
using System.Collections.Generic;
using Linq = System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using Annotation = BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Annotation;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  /// <summary>
  /// Public representation of the IcsVariable element; the flag properties map "true"/"false" text
  /// to nullable booleans, with null meaning the attribute is absent.
  /// </summary>
  public class IcsVariable : IcsObject<IcsVariableElement> 
  {
    /// <summary>
    /// The IcsVariable Id
    /// </summary>
    public string Id { get { return XmlElement.Id; } set { XmlElement.Id = value; } }


    /// <summary>
    /// Type of the IcsVariable. 
    /// </summary>
    public string Type { get { return XmlElement.Type; } set { XmlElement.Type = value; } }

    /// <summary>
    /// Frequency associated with a series.
    /// </summary>
    public string Frequency { get { return XmlElement.Freq; } set { XmlElement.Freq = value; } }

    /// <summary>
    /// Annotations applied to this IcsVariable.
    /// </summary>
    public IEnumerable<Annotation> Annotations
    {
      get
      {
        // A non-empty Annots string takes precedence over the structured list; "a;b" gives two
        // annotations marked Old.
        if (XmlElement.Annots != null && XmlElement.Annots != "")
        {
           //Using the "old" Annotations string instead
          return System.Linq.Enumerable.Select(XmlElement.Annots.Split(';'), (a)=>new Annotation{AnnotationName =a, Old=true});
        }

        // Null means the variable has no annotations at all; callers must handle a null result.
        if (XmlElement.Annotations == null)
        {
          return null;
        }

        if (XmlElement.Annotations != null)
        {
          return System.Linq.Enumerable.Select(XmlElement.Annotations, (e) => new Annotation(e));
        }
        else
        {
          return new List<Annotation>();
        }
      }
      set
      {
        // Setting writes only the structured list and leaves any Annots string in place, so the
        // string still wins on the next read.
        XmlElement.Annotations = IcsObject<AnnotationElement>.Unwrap(value);
      }
    }



    /// <summary>
    /// Compare Manager settings.
    /// </summary>
    public CompManager CompManager
    {
      // A new wrapper is returned on each read, but it edits the shared element.
      get { return new CompManager(XmlElement.CompManager); }
      set { XmlElement.CompManager = value.XmlElement; }
    }


    /// <summary>
    /// Parses ConfigDataAutoAxis value. 
    /// </summary>
    public bool? AutoAxis
    {
      // Stored text that is not a boolean makes bool.Parse throw.
      get { return ParseBool(XmlElement.AutoAxis); }
      set { XmlElement.AutoAxis = WriteBool(value); }
    }


    /// <summary>
    /// Parses ConfigDataCompare value. 
    /// </summary>
    public bool? SeriesCompare
    {
      get { return ParseBool(XmlElement.Compare); }
      set { XmlElement.Compare = WriteBool(value); }
    }


    /// <summary>
    /// Parses ConfigDataIndex value.  
    /// </summary>
    public bool? SeriesIndex
    {
      get { return ParseBool(XmlElement.Index); }
      set { XmlElement.Index = WriteBool(value); }
    }


    /// <summary>
    /// Parses ConfigDataRelative value. 
    /// </summary>
    public bool? SeriesRelative
    {
      get { return ParseBool(XmlElement.Relative); }
      set { XmlElement.Relative = WriteBool(value); }
    }


    /// <summary>
    /// Parses HideInChart value
    /// </summary>
    public bool? SeriesHide
    {
      get { return ParseBool(XmlElement.Hide); }
      set { XmlElement.Hide = WriteBool(value); }
    }


    /// <summary>
    /// Parses NeedsTicker value. 
    /// </summary>
    public bool? NeedsTicker
    {
      get { return ParseBool(XmlElement.NeedsTicker); }
      set { XmlElement.NeedsTicker = WriteBool(value); }
    }


    /// <summary>
    /// Parses Ticker value.  
    /// </summary>
    public string Ticker
    {
      // Returns "" rather than null when no ticker is stored.
      get { return (XmlElement.Ticker == null) ? "" : XmlElement.Ticker; }
      set { XmlElement.Ticker = value; }
    }


    /// <summary>
    /// Parses Currency value. 
    /// </summary>
    public string Currency
    {
      get { return XmlElement.Currency; }
      set { XmlElement.Currency = value; }
    }


    /// <summary>
    /// Parses DefaultedCurrency value. 
    /// </summary>
    public bool? DefaultedCurrency
    {
      get { return ParseBool(XmlElement.DefaultedCurrency); }
      set { XmlElement.DefaultedCurrency = WriteBool(value); }
    }


    /// <summary>
    /// Parses EndOfLineLabelsMode value. 
    /// </summary>
    public EndOfLineLabelsType? EndOfLineLabels
    {
      get { return XmlElement.EndOfLineLabelsMode.ParseEndOfLineLabels(); }
      // The enum value is written by the Name of its XMLNameAttribute, which the getter parses
      // back.
      set { XmlElement.EndOfLineLabelsMode = value.GetAttribute<XMLNameAttribute>().Name; }
    }


    /// <summary>
    /// The description of the variable, returning "" when none is stored.
    /// </summary>
    public string Description
    {
      get { return (XmlElement.Description == null) ? "" : XmlElement.Description; }
      set { XmlElement.Description = value; }
    }


    /// <summary>
    /// Null stays null so that an absent attribute keeps its meaning; any other text must be a
    /// boolean.
    /// </summary>
    private bool? ParseBool(string value)
    {
      if (value == null) { return null; }
      else { return bool.Parse(value); }
    }


    /// <summary>
    /// Writes lower case ("true"/"false") to match the stored form; null removes the attribute.
    /// </summary>
    private string WriteBool(bool? value)
    {
      if (!value.HasValue) { return null; }
      else { return value.ToString().ToLower(); }
    }


    /// <summary>
    /// Internal constructor
    /// </summary>
    internal IcsVariable(IcsVariableElement XmlElement)
      : base(XmlElement)
    { }


    /// <summary>
    /// Creates a new instance of the IcsVariable class, containing an empty XmlElement
    /// </summary>
    public IcsVariable()
      : this(new IcsVariableElement())
    { }

  }
}
