/*
 * Timer subclasses that report a duration when the base ScopedTimer calls CaptureMeasurement.
 * LoggingTimer writes a "scope = N.NN seconds" line to the log, and LoggingTimerWithAction also
 * passes the elapsed seconds to a callback. UsageLoggingTimer sends a timing record with the app
 * name, version and event name, and AtlasAndUsageTimer sends that record and then writes the log
 * line. Each override calls base.CaptureMeasurement first, so the inherited report always comes
 * before the subclass's own.
 */
using System;
using System.Globalization;

namespace BelreVo.Utilities.Atlas
{
  public class LoggingTimer : ScopedTimer
  {
    private readonly string _scope;

    public LoggingTimer(string scope)
    {
      _scope = scope;
    }

    protected override void CaptureMeasurement()
    {
      LogToAtlas(_scope, Timer.Elapsed.TotalSeconds);
    }

    public static void LogToAtlas(string message, double timeInSeconds)
    {
      // The invariant culture keeps a dot as the decimal separator in every locale, so 1.234
      // seconds logs as "scope = 1.23 seconds".
      Log.Info(String.Format(CultureInfo.InvariantCulture, "{0} = {1:0.00} seconds", message, timeInSeconds));
    }
  }

  public class LoggingTimerWithAction : LoggingTimer
  {
    private Action<double> _action;

    public LoggingTimerWithAction(string scope, Action<double> action) : base(scope)
    {
      _action = action;
    }

    protected override void CaptureMeasurement()
    {
      base.CaptureMeasurement();
      // Elapsed is read again here instead of reusing the logged value. Math.Round with two digits
      // uses the default to-even rule, so 1.235 becomes 1.24 and 1.245 becomes 1.24.
      _action?.Invoke(Math.Round(Timer.Elapsed.TotalSeconds, 2));
    }
  }

  public class UsageLoggingTimer : ScopedTimer
  {
    private readonly string _action;
    private readonly string _appName;
    private readonly string _appVersion;
    private readonly string _usageEventName;

    public UsageLoggingTimer(string action, string appName, string appVersion, string usageEventName)
    {
      _action = action;
      _appName = appName;
      _appVersion = appVersion;
      _usageEventName = usageEventName;
    }

    protected override void CaptureMeasurement()
    {
      // The cast narrows the double to a float, which keeps about seven significant digits.
      var elapsedTime = (float)Timer.Elapsed.TotalSeconds;
      Log.LogTiming(_action, elapsedTime, _appName, _appVersion, _usageEventName);
    }
  }

  public class AtlasAndUsageTimer : UsageLoggingTimer
  {
    private readonly string _atlasMessage;

    public AtlasAndUsageTimer(string action, string appName, string appVersion, string usageEventName,
      string atlasMessage = null) : base(action, appName, appVersion, usageEventName)
    {
      // A null atlasMessage falls back to the action name, so the log line always has a label.
      _atlasMessage = atlasMessage ?? action;
    }

    protected override void CaptureMeasurement()
    {
      base.CaptureMeasurement();
      LoggingTimer.LogToAtlas(_atlasMessage, Timer.Elapsed.TotalSeconds);
    }
  }
}
