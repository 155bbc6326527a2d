/*
 * Copies only the ID and Text entries of a shape's Props into a smaller object; a missing key
 * leaves the matching property null.
 */
namespace BelreVo.Office.Productivity.Core.Clients.PitchFlair.Models
{
    public class ShapePromptData
    {
        public string Id { get; }
        public string Text { get; }

        public ShapePromptData(ShapeData data)
        {
            if (data.Props.TryGetValue("ID", out string id))
            {
                this.Id = id;
            }

            if (data.Props.TryGetValue("Text", out string text))
            {
                this.Text = text;
            }
        }
    }
}
