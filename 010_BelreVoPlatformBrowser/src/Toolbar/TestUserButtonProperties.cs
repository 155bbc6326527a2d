/*
 * Test settings for a user button. Each image or tooltip setter records its own method name
 * instead of loading anything. The set is shared with the owning TestUserButton, so that button
 * can check whether every image method was called. Because it is a set, repeated calls count once.
 */
using System.Collections.Generic;

namespace BelreVo.Platform.Browser.Toolbar
{
   class TestUserButtonProperties : UserButtonProperties
   {
      private HashSet<TestUserButton.ImageButtonMethods> calledImageButtonMethods;

      /// <summary>
      /// Takes the button's set by reference, so entries added here are visible through the
      /// button's CalledImageButtonMethods.
      /// </summary>
      public TestUserButtonProperties(TestUserButton userButton) : base(userButton)
      {
         calledImageButtonMethods = userButton.CalledImageButtonMethods;
      }

      public override void SetSource(string source)
      {
         calledImageButtonMethods.Add(TestUserButton.ImageButtonMethods.SetSource);
      }

      public override void SetHoverSource(string hoverSource)
      {
         calledImageButtonMethods.Add(TestUserButton.ImageButtonMethods.SetHoverSource);
      }

      public override void SetPressedSource(string pressedSource)
      {
         calledImageButtonMethods.Add(TestUserButton.ImageButtonMethods.SetPressedSource);
      }
 
      public override void SetDisabledSource(string disabledSource)
      {
         calledImageButtonMethods.Add(TestUserButton.ImageButtonMethods.SetDisabledSource);
      }

      public override void SetToolTipInfo(string toolTipInfo)
      {
         calledImageButtonMethods.Add(TestUserButton.ImageButtonMethods.SetToolTipInfo);
      }
   }
}
