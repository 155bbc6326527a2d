/*
 * The test compiles two small assemblies into a temp components folder and writes
 * OnlineComponents.ini with one section per component; only one section gives a
 * REFERENCEDIDENTITY. It points the current user's BelreVoDir registry value at the folder,
 * installs the resolver, then restores the registry value. The mapped identity must then load from
 * that folder, while the component named only by PATH must not load.
 */
using System;
using System.CodeDom.Compiler;
using System.IO;
using System.Reflection;
using Microsoft.CSharp;
using Microsoft.Win32;
using Xunit;

namespace BelreVo.Platform.Initializer.Tests
{
    public class OnlineComponentsAssemblyResolverTests
    {
        /// <summary>
        /// Builds a component assembly outside the probing path and returns its full name.
        /// </summary>
        private static string BuildComponent(string file, string assemblyName)
        {
            // GenerateInMemory false writes the assembly to OutputAssembly, where GetAssemblyName
            // can read it.
            var options = new CompilerParameters { OutputAssembly = file, GenerateInMemory = false };
            var source = "[assembly: System.Reflection.AssemblyVersion(\"2.1.0.0\")] namespace " + assemblyName + " { public class Component { } }";
            var result = new CSharpCodeProvider().CompileAssemblyFromSource(options, source);
            Assert.False(result.Errors.HasErrors);
            return AssemblyName.GetAssemblyName(file).FullName;
        }

        [Fact]
        public void Install_ResolvesTheComponentsOfTheUsersConfigurationThatNameTheirIdentity()
        {
            // A unique folder keeps parallel or repeated runs apart.
            var dir = Path.Combine(Path.GetTempPath(), "OnlineComponents" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "components"));
            var mapped = BuildComponent(Path.Combine(dir, "components", "MappedComponent.dll"), "MappedComponent");
            BuildComponent(Path.Combine(dir, "components", "UnmappedComponent.dll"), "UnmappedComponent");
            // The identity is written in lower case while Assembly.Load below uses the original
            // casing, so the test expects a match that ignores case.
            File.WriteAllLines(Path.Combine(dir, "OnlineComponents.ini"), new[]
            {
                "[{0C1F2A3B-4D5E-4F60-8172-93A4B5C6D7E8}]",
                "PATH=" + Path.Combine(dir, "components", "MappedComponent.dll"),
                "REFERENCEDIDENTITY=" + mapped.ToLowerInvariant(),
                "[{1D2E3F40-5162-4738-89AB-CDEF01234567}]",
                "PATH=" + Path.Combine(dir, "components", "UnmappedComponent.dll"),
            });

            var locations = Registry.CurrentUser.CreateSubKey(@"Software\BelreVo\FileLocations");
            // The user's earlier value is kept so the finally block can put it back.
            var previous = locations.GetValue("BelreVoDir");
            locations.SetValue("BelreVoDir", dir);
            try
            {
                // The loads below run after the registry is restored, so the test expects Install
                // to have taken the folder already.
                new OnlineComponentsAssemblyResolver().Install();
            }
            finally
            {
                // Passing false to DeleteValue keeps it from throwing when the value is absent.
                if (previous == null) locations.DeleteValue("BelreVoDir", false);
                else locations.SetValue("BelreVoDir", previous);
            }

            var component = Assembly.Load(mapped);
            // The location proves the assembly came from the components folder.
            Assert.Equal(Path.Combine(dir, "components", "MappedComponent.dll"), component.Location);
            Assert.NotNull(component.GetType("MappedComponent.Component"));
            Assert.Throws<FileNotFoundException>(() => Assembly.Load("UnmappedComponent, Version=2.1.0.0, Culture=neutral, PublicKeyToken=null"));
        }
    }
}
