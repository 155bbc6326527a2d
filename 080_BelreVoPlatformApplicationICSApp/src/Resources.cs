/*
 * Builds absolute WPF pack URIs for image files in the Resources folder of the assembly that holds
 * this class, and returns null for a null image name.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Reflection;

namespace BelreVo.Platform.Application.ICS.Application
{
    /// <summary>
    /// Provides convenient access to Resources in the application assembly.
    /// </summary>
    static class Resources
    {
        public static Uri CreateImageUri(string imageName)
        {
            if (imageName == null)
            {
                return null;
            }

            var assemblyName = typeof(Resources).Assembly.GetName().Name;
            return new Uri(
                string.Format("pack://application:,,,/{0};component/Resources/{1}", assemblyName, imageName),
                UriKind.Absolute);
        }
    }
}
