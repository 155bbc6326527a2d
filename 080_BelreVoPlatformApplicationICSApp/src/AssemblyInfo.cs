using System;
using System.Reflection;

namespace BelreVo.Platform.Application.ICS.Application
{
  internal static class AssemblyInfo
  {
    private static readonly Lazy<string> VersionInitializer = new Lazy<string>(GetVersionOfCurrentAssembly);

    private static string GetVersionOfCurrentAssembly()
    {
      Assembly thisAssembly = typeof(AssemblyInfo).Assembly;

      var customVersionAttributes = thisAssembly.GetCustomAttributes(typeof(AssemblyFileVersionAttribute), inherit: true);
      if( (customVersionAttributes == null) || (customVersionAttributes.Length < 1) )
      {
        return thisAssembly.GetName().Version.ToString(4);
      }

      var fileVersionAttribute = (AssemblyFileVersionAttribute) customVersionAttributes[0];
      return fileVersionAttribute.Version;
    }

    internal static string Version => VersionInitializer.Value;
  }
}
