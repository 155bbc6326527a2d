/*
 * Settings contract for whether SharePoint Online is enabled. It also covers whether the
 * failed-authentication prompt shows, which can be suppressed until a given time.
 */
using System;

namespace BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline;

public interface ISharePointOnlineSettings
{
    bool IsFailedSharePointAuthenticationLinkHealingPromptEnabled();
    void SetDisableFailedSharePointAuthenticationPromptUntil(DateTime value);

    bool IsBelreVoSharePointOnlineEnabled();
    void SetBelreVoSharePointOnlineEnabled(bool value);
}
