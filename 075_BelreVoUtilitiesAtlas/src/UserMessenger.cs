/*
 * COM-visible IUserMessenger that turns numeric resource indexes into dialog text. Both report
 * methods look up "str" plus the index in this assembly's resources and use placeholder text when
 * the key is missing. Each shows a dialog with a single OK button. Any exception is caught and
 * logged with the message source, so it never reaches the COM caller.
 */
using System;
using System.Resources;
using System.Runtime.InteropServices;
using BelreVo.Interop.apwHresults;

namespace BelreVo.Utilities.Atlas
{
  /// <summary>
  /// The fixed GUID and ProgId let COM clients create the class by CLSID or by the name
  /// "DotNetUtilities.UserMessenger".
  /// </summary>
  [Guid("50E81351-F13B-4676-B54F-768911EF7ED2"), ComVisible(true), ProgId("DotNetUtilities.UserMessenger")]
  public class UserMessenger : IUserMessenger
  {
    private const string MessageUnavailable = "[Message unavailable]";
    private const string MessageTitleUnavailable = "[Message title unavailable]";
    private const int DefaultLong = -1;

    public void ReportMessage(int messageTextIndex, string messageSource, int messageSeverityLevel,
      int messageTitleIndex)
    {
      try
      {
        var resourceManager = BelreVo.Utilities.Atlas.Properties.Resources.ResourceManager;
        var messageText = GetStringFromResourceId(resourceManager, messageTextIndex, MessageUnavailable);
        var messageTitle = GetStringFromResourceId(resourceManager, messageTitleIndex, MessageTitleUnavailable);

        var buttons = new[] { "OK" };
        // The source is appended with no separator, so the text "Saved." and the source "Sync"
        // display as "Saved.Sync".
        CustomDialog.ShowDialog(messageTitle, messageText + messageSource, buttons, IconType.Information);
      }
      catch
      {
        Log.Error("Exception caught while reporting message from " + messageSource);
      }
    }

    public void ReportError(int messageTextIndex, string messageSource, int messageSeverityLevel,
      int messageTitleIndex, int errorNumber, string errorDescription,
      string errorInterfaceIID, string errorHelpFile, int errorHelpContext,
      int errorLastDllError)
    {
      try
      {
        var resourceManager = BelreVo.Utilities.Atlas.Properties.Resources.ResourceManager;
        // An index of -1 means "no text" and yields an empty string, so only the fixed header and
        // context lines appear. Any other missing index gets the placeholder instead.
        var messageText = -1 == messageTextIndex ? "" : GetStringFromResourceId(resourceManager, messageTextIndex, MessageUnavailable);
        var messageTitle = GetStringFromResourceId(resourceManager, messageTitleIndex, MessageTitleUnavailable);
        
        var buttons = new[] { "OK" };
        // For example, description "Timeout", number 5 and source "Sync" give three lines: "Error
        // Description: Timeout", "Error Number: 5" and "Error Source: Sync".
        var messageTextWithContext = "Error Description: " + errorDescription + "\n" +
                                     "Error Number: " + errorNumber + "\n" +
                                     "Error Source: " + messageSource;

        CustomDialog.ShowDialog(
          messageTitle,
          "An APW error has occurred. Please contact BelreVo.\n\n" + messageText + messageTextWithContext,
          buttons,
          IconType.Error);
      }
      catch
      {
        Log.Error("Exception caught while reporting error from  " + messageSource);
      }
    }

    private static string GetStringFromResourceId(ResourceManager rm, int resourceId, string notAvailableMessage)
    {
      // Index 12 becomes the key "str12". ResourceManager.GetString returns null for an absent
      // key, and the null is then replaced by the supplied placeholder.
      var messageText = rm.GetString("str" + resourceId.ToString());
      
      return messageText ?? notAvailableMessage;
    }
  }
}
