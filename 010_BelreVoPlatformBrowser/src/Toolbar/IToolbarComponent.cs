/*
 * Contract every toolbar component meets: a settable identifier and its settings object.
 */
namespace BelreVo.Platform.Browser.Toolbar
{
   public interface IToolbarComponent
   {
      string ID { get; set; }

      ComponentProperties Properties { get; }
   }
}
