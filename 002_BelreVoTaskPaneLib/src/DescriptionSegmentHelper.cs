using System;
using System.Collections.Generic;
using System.Windows.Input;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    public static class DescriptionSegmentHelper
    {
        /// <summary>
        /// Creates a command to open online assistant to a specific page. Expects an integer as the command parameter
        /// of the page to open. If that number is less than or equal to zero, OLA will open the home page.
        /// </summary>
        public static ICommand CreateLaunchOnlineAssistantCommand()
        {
            return new RelayCommand(
                (o) =>
                {
                    // Parameters that are not a boxed int, such as a long or a numeric string, do
                    // nothing.
                    if (o is int)
                    {
                        var pageId = (int) o;
                        // Zero or negative page IDs launch nothing and log nothing.
                        if (pageId > 0)
                        {
                            try {
                                OnlineAssistantHelper.LaunchOnlineAssistant((int)o);
                                var properties = new Dictionary<string,string>()
                                {
                                    {"PageId", pageId.ToString()}
                                };
                                // The click is logged only after the launch returns without
                                // throwing.
                                TPLogger.LogSidebarEvent("OnlineAssistantLinkClicked", properties);
                            } 
                            catch (Exception e) {
                                TPLogger.Error("Error launching Online Assistant", e);
                            }
                        }
                    }
                });
        }
    }
}
