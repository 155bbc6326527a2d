/*
 * Tests the key action and binding models: how a KeyAction is written out and compared, how
 * bindings read from a JSON profile keep a default that can be overridden and reset, and how two
 * bindings compare by the action in effect.
 */
using System.Collections.Generic;
using System.Linq;
using HotkeyManager.Models;
using Newtonsoft.Json;
using Xunit;

namespace HotkeyManager.Tests
{
    /// <summary>
    /// The hot-key manager's dialog is WPF, which does not run under Mono; its models are tested.
    /// </summary>
    public class ModelTests
    {
        /// <summary>
        /// One group with two bindings. The second has an empty key and no modifiers, which reads
        /// as "Not Defined".
        /// </summary>
        private const string Profiles = @"[
            { ""GroupName"": ""Links"", ""Bindings"": [
                { ""name"": ""PasteLinks"", ""description"": ""Paste links"", ""key"": ""V"", ""modifiers"": [""ctrl"", ""shift""] },
                { ""name"": ""Refresh"", ""description"": ""Refresh all"", ""key"": """", ""modifiers"": [] } ] } ]";

        [Fact]
        public void KeyAction_IsWrittenCtrlAltShiftInThatOrderAndComparesByKeyAndModifiers()
        {
            // Modifiers are matched regardless of case and order and are written in the order
            // CTRL, ALT, SHIFT. So ("shift", "Ctrl") prints as CTRL+SHIFT+F5.
            var action = new KeyAction("F5", new List<string> { "shift", "Ctrl" });

            Assert.Equal("CTRL+SHIFT+F5", action.ToString());
            Assert.Equal("Not Defined", KeyAction.UNDEFINED.ToString());
            // A repeated "shift" still compares equal, so duplicate modifiers do not matter.
            Assert.Equal(action, new KeyAction("F5", new List<string> { "CTRL", "SHIFT", "shift" }));
            // The key itself is compared with case, so "f5" differs from "F5".
            Assert.NotEqual(action, new KeyAction("f5", new List<string> { "CTRL", "SHIFT" }));
            Assert.NotEqual(action, new KeyAction("F5", new List<string> { "CTRL" }));
            // An empty key with null modifiers equals UNDEFINED.
            Assert.Equal(KeyAction.UNDEFINED, new KeyAction("", null));
        }

        [Fact]
        public void Binding_ReadFromTheProfilesGivesItsDefaultUntilOverridden()
        {
            var groups = JsonConvert.DeserializeObject<List<KeyActionBindingGroup>>(Profiles);
            var paste = groups[0].Find("PasteLinks");
            var changes = new List<string>();
            paste.PropertyChanged += (sender, args) => changes.Add(args.PropertyName);

            Assert.Equal("Paste links", paste.BindingDescription);
            Assert.Equal("CTRL+SHIFT+V", paste.BoundKeyAction.ToString());
            Assert.False(paste.IsBoundToCustomKeyAction());
            Assert.Equal("Not Defined", groups[0].Find("Refresh").BoundKeyAction.ToString());
            // Find matches names with case, so "refresh" finds nothing.
            Assert.Null(groups[0].Find("refresh"));

            paste.BoundKeyAction = new KeyAction("P", new List<string> { "alt" });
            Assert.True(paste.IsBoundToCustomKeyAction());
            Assert.Equal("ALT+P", paste.BoundKeyAction.ToString());

            paste.ResetBoundKeyActionToDefault();
            Assert.False(paste.IsBoundToCustomKeyAction());
            Assert.Equal("CTRL+SHIFT+V", paste.BoundKeyAction.ToString());
            // Setting a custom action and resetting it each raise exactly one BoundKeyAction
            // change.
            Assert.Equal(new[] { "BoundKeyAction", "BoundKeyAction" }, changes);
        }

        [Fact]
        public void Bindings_AreEqualByTheirEffectiveAction()
        {
            // Two separate deserialisations give independent bindings, so changing one cannot
            // affect the other.
            var first = JsonConvert.DeserializeObject<List<KeyActionBindingGroup>>(Profiles)[0].Find("PasteLinks");
            var second = JsonConvert.DeserializeObject<List<KeyActionBindingGroup>>(Profiles)[0].Find("PasteLinks");

            // Same key and modifiers in a different order, so the bindings are equal even though
            // the second one is custom-bound.
            second.BoundKeyAction = new KeyAction("V", new List<string> { "SHIFT", "CTRL" });
            Assert.Equal(first, second);

            second.BoundKeyAction = new KeyAction("V", new List<string> { "CTRL" });
            Assert.NotEqual(first, second);
        }
    }
}
