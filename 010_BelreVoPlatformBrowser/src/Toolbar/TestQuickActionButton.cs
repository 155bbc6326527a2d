using System;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser.Toolbar
{
   //class to be used in unit tests only to check the behavior of the quick action button
   public class TestQuickActionButton : QuickActionButton
   {
      /// <summary>
      /// Built with no browser, so no XAML or browser wiring is set up.
      /// </summary>
      public TestQuickActionButton() : base(null)
      {

      }

      /// <summary>
      /// Returns false when OnQuickAction throws InvalidOperationException, which happens when no
      /// menu items are configured. Any other exception is logged and still counts as valid.
      /// </summary>
      public bool IsQuickActionMenuValid()
      {
         try
         {
            //quick action menu items are not specified - should throw an InvalidOperationException
            OnQuickAction(null, null);
         }
         catch (InvalidOperationException)
         {
            return false;
         }
         catch (Exception e)
         {
            Log.Error("Exception thrown while unit testing the quick action button: ", e);
         }
         return true;
      }
   }
}
