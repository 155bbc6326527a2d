/*
 * Holds a shape's width and height under lowercase JSON keys.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models {
  using Newtonsoft.Json;

  public class ShapeSize {
    [JsonProperty("width")]
    public double Width { get; set; }

    [JsonProperty("height")]
    public double Height { get; set; }
  }
}
