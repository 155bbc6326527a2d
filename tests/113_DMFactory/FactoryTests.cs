/*
 * Tests the factory's assembly and type descriptors and its engine getters. AssemblyInfoBase
 * builds a full assembly display name from a name, a public key token and a culture, taking the
 * version from the Factory's own assembly. TypeInfoBase pairs a type name with such a descriptor
 * and loads the type through it. SampleEngine is an empty type in this test assembly that
 * TypeInfoBase is asked to find.
 */
using System.Reflection;
using Xunit;

namespace DMFactory.Tests
{
    public class SampleEngine
    {
    }

    public class FactoryTests
    {
        [Fact]
        public void AssemblyInfo_NamesTheStrongNamedAssemblyAtTheFactorysVersion()
        {
            string version = typeof(Factory).Assembly.GetName().Version.ToString();

            // Both expected strings use the Factory assembly's version. With no culture given, the
            // name reads Culture=neutral, and the de-DE culture passed below replaces it.
            Assert.Equal($"DMCoiCom_NET, Version={version}, Culture=neutral, PublicKeyToken=fb49c9d913051d42",
                new DMCoiComAssemblyInfo().GetAssemblyInfoString());
            Assert.Equal($"Engine, Version={version}, Culture=de-DE, PublicKeyToken=0123456789abcdef",
                new AssemblyInfoBase("Engine", "0123456789abcdef", "de-DE").GetAssemblyInfoString());
        }

        [Fact]
        public void AssemblyInfo_WithAFieldMissingGivesNoStringAndNoAssembly()
        {
            // An empty token, an empty name or a null culture each make the descriptor give null,
            // never a partial display name or an assembly.
            Assert.Null(new AssemblyInfoBase("Engine", "").GetAssemblyInfoString());
            Assert.Null(new AssemblyInfoBase("", "0123456789abcdef").GetAssembly());
            Assert.Null(new AssemblyInfoBase("Engine", "0123456789abcdef", null).GetAssemblyInfoString());
        }

        [Fact]
        public void TypeInfo_LoadsTheTypeFromItsAssembly()
        {
            // The descriptor names this test assembly, with the literal text "null" as its token.
            // The test expects SampleEngine to load through it.
            var info = new TypeInfoBase("Engine.Sample", typeof(SampleEngine).FullName,
                new AssemblyInfoBase(typeof(SampleEngine).Assembly.GetName().Name, "null"));

            Assert.Equal(typeof(SampleEngine), info.GetTypeInfo());
            // An unknown type name gives null instead of throwing, and so does an empty type name
            // on the next assertion.
            Assert.Null(new TypeInfoBase("Engine.Other", "DMFactory.Tests.Missing",
                new AssemblyInfoBase(typeof(SampleEngine).Assembly.GetName().Name, "null")).GetTypeInfo());
            Assert.Null(new TypeInfoBase("Engine.Sample", "", new AssemblyInfoBase("Engine", "null")).GetTypeInfo());
        }

        [Fact]
        public void Factory_GivesNothingWhenTheDmEnginesAreNotInstalled()
        {
            // The DM engines (DMVBLibB_NET, DMXLLibB_NET, BelroRen_NET ...) are not beside the factory here.
            Assert.Null(Factory.GetHotKeyController());
            // A null argument is accepted, and the getter still gives null.
            Assert.Null(Factory.GetUndoRedoController(null));
            Assert.Null(Factory.GetBelroRenLinkInfoType());
            Assert.Null(Factory.LanteRenDispatcherTypeInfo());
        }
    }
}
