namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib
{
  using System;
  using System.Collections.Generic;
  using System.Linq;
  using System.Runtime.Serialization;
  using Xml;

  /// <summary>
  /// FDS Annotation implementation class, which has been serialized for persistence to support Annotation
  /// Subscription data requests
  /// </summary>
  public class Annotation : IcsObject<AnnotationElement>
  {
    /// <summary>
    /// Held only in memory; it is not written to the annotation XML, so it is lost on save and
    /// reload.
    /// </summary>
    private bool _old;

    /// <summary>
    /// Gets or sets the annotation/study name.
    /// </summary>
    /// <value>The annotation name.</value>
    public string AnnotationName
    {
      get { return XmlElement.Annot; }
      set { XmlElement.Annot = value; }
    }

    /// <summary>
    /// Gets or sets the filter of the annotation in string form.
    /// This property has been deprecated because a filter was extended to support lists,
    /// use FilterList instead.
    /// </summary>
    /// <value>The filter.</value>
    public string Filter
    {
      get { return XmlElement.Filter; }
      set { XmlElement.Filter = value; }
    }

    /// <summary>
    /// Gets or sets the filters of the annotation.
    /// </summary>
    /// <value>The filters.</value>
    public List<Filter> FilterList
    {
      get
      {
        // A missing filter list reads as empty; the new list is detached, so adding to it changes
        // nothing stored.
        if (XmlElement.ListFilter == null)
        {
          return new List<Filter>();
        }

        // The returned list is a copy; changes must be assigned back through the setter to
        // persist.
        var filters = XmlElement.ListFilter.Select(
          a => IcsChartTemplateLib.Filter.Create(a))
          .ToList();

        // Any stored filter that Filter.Create cannot rebuild fails the whole read instead of
        // being dropped silently.
        if (filters.Contains(null))
        {
          throw new SerializationException("Unable to deserialize SelectedAnnotation filters.");
        }

        return filters;
      }

      set
      {
        // Null removes the filter list from the XML, which then reads back as an empty list.
        if (value == null)
        {
          XmlElement.ListFilter = null;
          return;
        }

        XmlElement.ListFilter = value.Select(
          a => a.ToSerialize())
          .ToArray();
      }
    }

    /// <summary>
    /// Gets or sets the arguments of the annotation.
    /// </summary>
    /// <value>The arguments.</value>
    public List<string> Arguments
    {
      get
      {
        // A missing argument list reads as empty; the returned list is a copy, so edits need the
        // setter.
        if (XmlElement.Arguments == null)
        {
          return new List<string>();
        }

        return XmlElement.Arguments.ToList();
      }

      set
      {
        if (value == null)
        {
          // Null removes the arguments from the XML, so they read back as an empty list.
          XmlElement.Arguments = null;
          return;
        }

        XmlElement.Arguments = value.ToArray();
      }
    }

    /// <summary>
    /// Gets or sets the color of the annotation.
    /// </summary>
    /// <value>The color.</value>
    public int AnnotColor
    {
      get
      {
        return XmlElement.AnnotColor;
      }

      set
      {
        XmlElement.AnnotColor = value;
      }
    }

    /// <summary>
    /// Gets or sets the color of the annotation text.
    /// </summary>
    /// <value>The color.</value>
    public int TextColor
    {
      get
      {
        return XmlElement.TextColor;
      }

      set
      {
        XmlElement.TextColor = value;
      }
    }

    /// <summary>
    /// Gets or sets the size of the annotation.
    /// </summary>
    /// <value>The size.</value>
    public int AnnotSize
    {
      get
      {
        return XmlElement.AnnotSize;
      }

      set
      {
        XmlElement.AnnotSize = value;
      }
    }

    /// <summary>
    /// Gets or sets the size of the annotation text.
    /// </summary>
    /// <value>The size.</value>
    public int TextSize
    {
      get
      {
        return XmlElement.TextSize;
      }

      set
      {
        XmlElement.TextSize = value;
      }
    }

    /// <summary>
    /// Gets or sets the marker type.
    /// </summary>
    /// <value>The marker type.</value>
    public int MarkerType
    {
      get
      {
        return XmlElement.MarkerType;
      }

      set
      {
        XmlElement.MarkerType = value;
      }
    }

    /// <summary>
    /// Gets or sets the text.
    /// </summary>
    /// <value>The text.</value>
    public string Text
    {
      get
      {
        return XmlElement.Text;
      }

      set
      {
        XmlElement.Text = value;
      }
    }

    /// <summary>
    /// Gets or sets the check boxes.
    /// </summary>
    /// <value>The check boxes.</value>
    public string CheckBoxes
    {
      get
      {
        return XmlElement.CheckBoxes;
      }

      set
      {
        XmlElement.CheckBoxes = value;
      }
    }

    /// <summary>
    /// Gets or sets a value indicating whether this <see cref="Annotation"/> is old.
    /// An old annotation is a fully instantiated annotation that has been customized either via a save or through
    /// the Analyst panel.
    /// </summary>
    /// <value><c>true</c> if old; otherwise, <c>false</c>.</value>
    public bool Old
    {
      get
      {
        return _old;
      }

      set
      {
        _old = value;
      }
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="Annotation"/> class.
    /// </summary>
    internal Annotation(AnnotationElement XmlElement)
      : base(XmlElement)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="Annotation"/> class.
    /// </summary>
    public Annotation()
      : this(new AnnotationElement())
    {
    }
  }
}
