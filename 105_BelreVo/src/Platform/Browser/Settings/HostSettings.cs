/*
 * Contract for named host settings: values are read by property name, names can be listed, and
 * changes are announced through INotifyPropertyChanged.
 */
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.Platform.Browser.Settings
{
    public interface HostSettings : INotifyPropertyChanged
    {
        object GetProperty(string propertyName);
        bool ContainsProperty(string propertyName);
        List<string> GetPropertyNames();
    }
}
