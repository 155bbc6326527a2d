using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.ApplicationInterface;
using System.ComponentModel;
using System.Windows.Media;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The host's settings that the application reads and follows (HostApplicationSettingsWrapper in the workstation, ExternalMarqueeHostSettings in Office).
    /// </summary>
    public interface IHostApplicationSettings : INotifyPropertyChanged, IDisposable
    {
        TimeZoneInfo TimeZone { get; }
        BritishCurrencyUnit BritishCurrencyUnit { get; }
        string HomeExchange { get; }
        DateFormatInfo DateFormat { get; }
        Color UpColor { get; }
        Color DownColor { get; }
        Color FlashUptickColor { get; }
        Color FlashDowntickColor { get; }
        bool IsTypeAheadPrimaryOnly { get; }
    }
}
