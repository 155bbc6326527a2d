/*
 * Copies an Excel interop OLE object into a JSON-serializable model. The constructor reads its
 * values once, while Type and IsActiveGraph are computed on each read. The empty constructor
 * leaves every value at its default.
 */
using System;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models {
  public class WorkbookOleObject : IWorkbookObject {
    /// <summary>
    /// Compared as a case-insensitive prefix, so a ProgId that begins with this text and has more
    /// after it still matches.
    /// </summary>
    public const string ActiveGraphProgId = "FDSCHART.FDSChartCtrl";

    [JsonProperty("type")]       public string     Type             { get { return "OLEObject"; } }
    [JsonProperty("name")]       public string     Name             { get; set; }
    [JsonProperty("index")]      public int        Index            { get; set; }
    [JsonProperty("progId")]     public string     ProgId           { get; set; }
    [JsonProperty("oleType")]    public XlOLEType  OleType          { get; set; }
    [JsonProperty("isActiveGraph")]
    public bool       IsActiveGraph    { get { return ProgId != null && ProgId.StartsWith(ActiveGraphProgId, StringComparison.InvariantCultureIgnoreCase); } }
    [JsonProperty("sheetRef")]   public SheetRef   SheetRef         { get; set; }
    [JsonProperty("position")]   public ShapePosition Position         { get; set; }
    [JsonProperty("id")]         public int        Id               { get; set; }

    public WorkbookOleObject() { }
    public WorkbookOleObject(Microsoft.Office.Interop.Excel.OLEObject oleObject, SheetRef sheetRef = null) {
      // Interop indexes start at 1, so an OLE object at index 1 is stored as 0.
      Index     = oleObject.Index - 1;
      Name      = oleObject.Name;
      ProgId    = oleObject.progID;
      OleType   = (XlOLEType)oleObject.OLEType;
      // sheetRef defaults to null, so SheetRef stays null when no sheet is passed.
      SheetRef  = sheetRef;
      Position  = new ShapePosition { Top = oleObject.Top, 
                                      Left = oleObject.Left, 
                                      Width = oleObject.Width, 
                                      Height = oleObject.Height };
      // The id comes from the object's shape range, not from the OLE object itself.
      Id        = oleObject.ShapeRange.ID;
    }
  }
}
