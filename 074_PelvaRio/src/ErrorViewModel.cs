/*
 * Describes one error page. The message-only constructor shows free text. The ErrorID constructor
 * picks a fixed message and support link for the code, sets UseEIDFormat, and logs the code and
 * message with the caller's file and line. GenerateErrorView maps HTTP status codes to ErrorIDs
 * for callers such as ApplicationViewModel. Each property raises change notification for the bound
 * view.
 */
using System;

namespace PelvaRio
{
  public class ErrorViewModel : BaseViewModel
  {
    /// <summary>
    /// These numbers are logged as the error code through the int cast in the log message, so
    /// changing one changes the logged code.
    /// </summary>
    public enum ErrorID
    {
      UnableToCommunicate = 1019,
      Forbidden = 4001,
      DeviceLimitReached = 4002,
      DeviceNotFound = 4003,
      AccountIssue = 4004,
      UnexpectedError = 4005,
      Unauthorized = 4006,
    }

    private string _messageLine;
    private bool _canReset;
    private bool _useEIDFormat;
    private ErrorID _eid;
    private Uri _eidUrl;

    public ErrorViewModel(bool canReset, string messageLine)
    {
      MessageLine = messageLine;
      CanReset = canReset;
      UseEIDFormat = false;
    }

    /// <summary>
    /// C# fills the caller attributes from the call site, so the log names where the error was
    /// raised rather than this file. Callers should not pass them.
    /// </summary>
    public ErrorViewModel(bool canReset, ErrorID eid, 
      [System.Runtime.CompilerServices.CallerFilePath] string callingFilePath = "",
      [System.Runtime.CompilerServices.CallerLineNumber] int callingFileLineNumber = 0)
    {
      CanReset = canReset;
      UseEIDFormat = true;
      EID = eid;

      switch (eid)
      {
        case ErrorID.UnableToCommunicate:
          EIDUrl = new Uri("https://support.contoso.example/eid/1019/");
          MessageLine = "Unable to communicate with Contoso web services. You may not currently have access to the Internet or your internal web proxy, firewall, or VPN may be blocking https://*.contoso.example.";
          break;
        case ErrorID.Forbidden:
          EIDUrl = new Uri("https://support.contoso.example/eid/4001/");
          MessageLine = "Your corporate email does not appear to be associated with the Contoso username and serial number that was previously used to login.";
          break;
        case ErrorID.DeviceLimitReached:
          EIDUrl = new Uri("https://support.contoso.example/eid/4002/");
          MessageLine = "Unable to authenticate. Device limit reached.";
          break;
        case ErrorID.DeviceNotFound:
          EIDUrl = new Uri("https://support.contoso.example/eid/4003/");
          MessageLine = "Unable to authenticate. An unexpected error occurred while processing the selected device.";
          break;
        case ErrorID.AccountIssue:
          EIDUrl = new Uri("https://support.contoso.example/eid/4004/");
          MessageLine = "Unable to authenticate. There is an issue with your Contoso account that may be the result of a subscription change, account reassignment, or recent account reactivation or creation.";
          break;
        // Covers UnexpectedError and any value outside the enum. The Unauthorized case after it
        // still matches, because C# case order does not affect which label is taken.
        default:
          EIDUrl = new Uri("https://support.contoso.example/eid/4005/");
          MessageLine = "Unable to authenticate. An unexpected error has occurred.";
          break;
        case ErrorID.Unauthorized:
          EIDUrl = new Uri("https://support.contoso.example/eid/4006/");
          MessageLine = "Unable to authenticate. Your verification code may have expired.";
          break;

      }

      // Logged at info level after MessageLine is set, so the entry carries the final text.
      BelreVo.Utilities.Atlas.Log.LogMessage(BelreVo.Interop.AtlasLogging.AtlasLoggingLevel.AtlasLogLevelInfo,
        callingFilePath,
        callingFileLineNumber,
        $"Triggered EID {(int)EID}. UI Message: \"{MessageLine}\"");
    }

    /// <summary>
    /// Only 401 and 502 allow reset. For example, 500 gives EID 4005 with CanReset false, and 502
    /// gives 1019 with CanReset true.
    /// </summary>
    public static ErrorViewModel GenerateErrorView(System.Net.HttpStatusCode responseCode)
    {
      switch (responseCode)
      {
        case System.Net.HttpStatusCode.Unauthorized:
          return new ErrorViewModel(true, ErrorID.Unauthorized);
        case System.Net.HttpStatusCode.BadGateway:
          return new ErrorViewModel(true, ErrorID.UnableToCommunicate);
        default:
          return new ErrorViewModel(false, ErrorID.UnexpectedError);
      }
    }


    public string MessageLine
    {
      get { return _messageLine; }
      set
      {
        _messageLine = value;
        RaisePropertyChanged("MessageLine");
      }
    }

    public bool CanReset
    {
      get { return _canReset; }
      set
      {
        _canReset = value;
        RaisePropertyChanged("CanReset");
      }
    }

    /// <summary>
    /// True for the ErrorID constructor and false for the message-only one, so EID and EIDUrl are
    /// set only when it is true.
    /// </summary>
    public bool UseEIDFormat
    {
      get { return _useEIDFormat; }
      set
      {
        _useEIDFormat = value;
        RaisePropertyChanged("UseEIDFormat");
      }
    }

    public ErrorID EID
    {
      get { return _eid; }
      set
      {
        _eid = value;
        RaisePropertyChanged("EID");
      }
    }

    public Uri EIDUrl
    {
      get { return _eidUrl; }
      set
      {
        _eidUrl = value;
        RaisePropertyChanged("EIDUrl");
      }
    }
  }
}
