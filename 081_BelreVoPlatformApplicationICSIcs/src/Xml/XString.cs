using System;
using System.Diagnostics.Contracts;
using System.Xml.Serialization;

namespace BelreVo.Platform.Application.ICS.IcsChartTemplateLib.Xml
{
  /// <summary>
  /// XmlElement with text content
  /// </summary>
  public class XString
  { 
    private string _accumulatedText;
    /// <summary>
    /// Each Text or Literal assignment is appended, so a deserialized mix such as "a" followed by a
    /// literal "b" yields "ab".
    /// </summary>
    private void AccumulateString(string s) { if (_accumulatedText == null) { _accumulatedText = s; return; } _accumulatedText += s; }

    private string _text;
    /// <summary>
    /// The last values set; ToString returns the accumulated text instead.
    /// </summary>
    private string _literal;


    /// <summary>
    /// Text
    /// </summary>
    [XmlText]
    public string Text {
      get { return _text; }
      // Setting appends to the accumulated text and does not replace it, so setting "x" and then
      // "y" gives "xy".
      set { _text = value; AccumulateString(_text); }
    }


    /// <summary>
    /// ALVATECLiteral
    /// </summary>
    [XmlElement("ALVATECLiteral")]
    public string Literal {
      get { return _literal; }
      // Literal parts are appended in the order they are assigned.
      set { _literal = value; AccumulateString(_literal); }
    }


    /// <summary>
    /// Converts the instance to a <see cref="string">String</see>
    /// </summary>
    [ContractOption("runtime", "checking", false)]
    public override string ToString() { return _accumulatedText; }


    /// <summary>
    /// Converts an XString to string
    /// </summary>
    public static implicit operator string(XString xs) { if (xs == null) { return ""; } return xs.ToString(); }


    /// <summary>
    /// Converts a string to XString
    /// </summary>
    public static implicit operator XString(string s) { return new XString { Text = s }; }

  }



  /// <summary>
  /// Extensions for XString
  /// </summary>
  internal static class XStringExt
  {
    /// <summary>
    /// Converts strings to XStrings array
    /// </summary>
    public static XString[] ToXStrings(this System.Collections.Generic.IEnumerable<string> e) { if (e == null) { return null; } return System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select<string, XString>(e, (string s) => (XString)s)); }


    /// <summary>
    /// Converts an XStrings array to strings
    /// </summary>
    public static System.Collections.Generic.IEnumerable<string> ToStrings(this System.Collections.Generic.IEnumerable<XString> e) { if (e == null) { return null; } return System.Linq.Enumerable.Select<XString, string>(e, (XString s) => (string)s); }
  }
}
