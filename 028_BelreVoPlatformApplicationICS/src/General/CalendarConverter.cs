/*
 * Fills itself, as a string-to-string dictionary, with the global calendar dictionary fetched once
 * through a service protocol during construction. On a non-success status it shows a warning box
 * and the instance stays empty.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Service;

namespace BelreVo.Platform.Application.ICS.General
{
    public class CalendarConverter : Dictionary<string, string>
    {
        public CalendarConverter()
        {
            var request = new ReadGlobalCalendarDictRequest();
            var response = ((IServiceProtocolFactory)new IcsServiceTorvozoProtocolFactory(new DefaultLoggingService())).CreateProtocol<ReadGlobalCalendarDictResponse>().Execute(request);
            if (response.Status != IcsServiceStatus.Success)
            {
                System.Windows.MessageBox.Show("Encountered an error while attempting to fetch the calendar data", "Interactive Charting", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                // Returning here leaves the dictionary empty instead of throwing, so callers see a
                // failed fetch only as a missing or zero Count result.
                return;
            }
            foreach (var entry in response.CalendarDict.ToDictionary())
            {
                Add(entry.Key, entry.Value);
            }
        }
    }
}
