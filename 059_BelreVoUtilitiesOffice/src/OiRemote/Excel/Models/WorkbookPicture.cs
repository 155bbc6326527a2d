/*
 * Copies an Excel interop shape into a JSON-serializable picture model. It stores the sheet by
 * name only.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models {
  using Newtonsoft.Json;

  public class WorkbookPicture : IWorkbookObject {
    [JsonProperty("type")]
    public string Type { get { return "Picture"; } }

    [JsonProperty("id")]
    public int Id { get; set; } // unique id of the shape

    [JsonProperty("name")]
    public string Name { get; set; }

    [JsonProperty("sheetName")]
    public string SheetName { get; set; }

    [JsonProperty("position")]
    public ShapePosition Position { get; set; }

    [JsonProperty("size")]
    public ShapeSize Size { get; set; }

    public WorkbookPicture() { }
    public WorkbookPicture(Microsoft.Office.Interop.Excel.Shape shape, string sheetName = null) {
      Id = shape.ID;
      Name = shape.Name;
      SheetName = sheetName;

      // Unlike WorkbookOleObject, where Position also carries width and height, this Position
      // holds only Top and Left, and the dimensions go into Size.
      Position = new ShapePosition { Top = shape.Top, Left = shape.Left };
      Size = new ShapeSize { Width = shape.Width, Height = shape.Height };
    }
  }
}
