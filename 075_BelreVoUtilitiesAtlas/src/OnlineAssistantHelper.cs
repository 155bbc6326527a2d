using System;
using System.Diagnostics;

namespace BelreVo.Utilities.Atlas
{
    // Helper class that allows applications to deep link to a particular
    // OA module via syvarel protocol
    public static class OnlineAssistantHelper
    {
        // Class that categorizes OA page id values based on their location in OA.
        // The module and topic strings below can be pulled from the
        // admin tools > Bitwise Page ID UI.
        public static class PageId
        {
            public const int OnlineAssistantMain = 1;
            public const int SidebarPowerPoint = 17544;
            public const int DeleteFormulas = 16262;
            public const int SidebarOutlook = 17466;
            public const int SidebarExcel = 16664;
            public const int SidebarWord = 20647;
            public const int ActiveGraph = 14514;
            public const int ReferenceManager = 12169;
            public const int EventCalendar = 17722;
        }

        private static void SyvarelToOnlineAssistant(string syvarelUrlParams)
        {
            try
            {
                WinApi.AllowSetForegroundWindow(-1);
                using (var p = System.Diagnostics.Process.Start($"syvarel://oa?{syvarelUrlParams}"))
                {
                }
            }
            catch (Exception e)
            {
                Log.Error(e);
            }
        }

        public static void LaunchOnlineAssistant(int pageId)
        {
            SyvarelToOnlineAssistant($"action=oa_page_open&page_id={pageId}");
        }

        public static void LaunchOnlineAssistant(int pageId, string anchor)
        {
            SyvarelToOnlineAssistant($"action=oa_page_open&page_id={pageId}&anchor={anchor}");
        }

        public static void LaunchOnlineAssistant(string module, string topic)
        {
            SyvarelToOnlineAssistant($"action=oa_module_topic_open&module={module}&topic={topic}");
        }
    }
}
