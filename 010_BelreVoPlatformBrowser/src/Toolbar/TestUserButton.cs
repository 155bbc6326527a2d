using System.Collections.Generic;

namespace BelreVo.Platform.Browser.Toolbar
{
   //class to be used in unit tests only to check the behavior of the user defined button
   public class TestUserButton : UserButton
   {
      /// <summary>
      /// One value per image setter; AllImageButtonMethodsCalled compares the set size to this
      /// count, so it must match the setters tracked.
      /// </summary>
      public enum ImageButtonMethods
      {
         SetSource,
         SetHoverSource,
         SetPressedSource,
         SetDisabledSource,
         SetToolTipInfo
      }

      private static readonly int imageButtonMethods = System.Enum.GetNames(typeof(ImageButtonMethods)).Length;

      public HashSet<ImageButtonMethods> CalledImageButtonMethods { get; private set; }

      public TestUserButton() : base(null)
      {
         CalledImageButtonMethods = new HashSet<ImageButtonMethods>();
         // Replaces the real properties so that setters only record calls instead of loading
         // images.
         Properties = new TestUserButtonProperties(this);
      }

      public bool AllImageButtonMethodsCalled()
      {
          return CalledImageButtonMethods.Count == imageButtonMethods;
      }
   }
}
