/*
 * Counter that reads as a boolean. Setting true increments it and setting false decrements it, and
 * Value stays true while the count is above zero, so true, true, false leaves 1 and still reads
 * true.
 */
namespace BelreVo.Platform.Application.ICS.Core.Utility
{
   public class ReentrantBoolean
   {
      int _value;

      public ReentrantBoolean(bool initialValue=false)
      {
         ResetTo(initialValue);
      }

      public bool Value
      {
         get { return _value > 0; }
         set
         {
            if (value == false)
               _value = checked(_value - 1);
            else
               _value = checked(_value + 1);
         }
      }

      public void ResetTo(bool value)
      {
         if (value)
            _value = 1;
         else
            _value = 0;
      }
   }
}
