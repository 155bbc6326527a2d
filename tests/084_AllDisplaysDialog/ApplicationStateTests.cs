/*
 * Feeds a dictionary-backed IApplicationState into ApplicationState. It checks how the host's
 * stored keys, several of them JSON text, become the dialog's active tab, workspace path, profile
 * lists, tab tree and popup list, including missing and malformed input.
 */
using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;
using Xunit;

namespace AllDisplaysDialog.Tests
{
    // The dialog's preferences as the host hands them over in its component state.
    public class ApplicationStateTests
    {
        /// <summary>
        /// In-memory host: values live in Values keyed by name, and Close and Dispose do nothing.
        /// </summary>
        private sealed class HostState : IApplicationState
        {
            public readonly Dictionary<string, object> Values = new Dictionary<string, object>();

            public bool Read(string key, out object value) => Values.TryGetValue(key, out value);

            /// <summary>
            /// Succeeds only when the key exists and the stored object is of type T. Otherwise
            /// value is default and false is returned, so a stored int read as string fails.
            /// </summary>
            public bool Read<T>(string key, out T value)
            {
                object raw;
                if (Values.TryGetValue(key, out raw) && raw is T)
                {
                    value = (T)raw;
                    return true;
                }
                value = default(T);
                return false;
            }

            /// <summary>
            /// Overwrites any earlier value under the same key.
            /// </summary>
            public void Write(string key, object value) => Values[key] = value;
            public void Close() { }
            public void Dispose() { }
        }

        [Fact]
        public void ReadsTheHostsPreferences()
        {
            var host = new HostState();
            host.Write("ActiveTabName", "Equity");
            host.Write("WorkspacePath", @"C:\work\fnordspaces\mine");
            host.Write("ProfileLists", "{\"Peers\":[\"AAPL\",\"MSFT\"]}");
            host.Write("Tabs", "[{\"Name\":\"Equity\",\"Children\":[{\"Name\":\"Price Chart\",\"Id\":\"Price Chart\",\"TypeId\":\"Component\",\"IconText\":\"PC\",\"Background\":255}]}]");
            // The popup list repeats News, so the two entries expected below mean duplicates
            // collapse.
            host.Write("PopupComponents", "[\"News\",\"News\",\"Company Snapshot\"]");

            var state = new ApplicationState(host);

            Assert.Equal("Equity", state.ActiveTab);
            Assert.Equal(@"C:\work\spaces\mine", state.WorkspacePath);
            Assert.Equal(new[] { "AAPL", "MSFT" }, state.ProfileListMap["Peers"]);
            var tab = Assert.Single(state.Tabs);
            Assert.Equal("Equity", tab.Name);
            var view = Assert.Single(tab.Children);
            Assert.Null(view.Children);
            Assert.Equal("PC", view.IconText);
            // Background arrives as the JSON number 255 and is read back as an unsigned value.
            Assert.Equal(255u, view.Background);
            Assert.Equal(2, state.PopupComponents.Count);
            Assert.Contains("Company Snapshot", state.PopupComponents);
            // OpenOutside was never written, so it reads as false.
            Assert.False(state.OpenOutside);
        }

        [Fact]
        public void BadProfileListsGiveNoListsButTheRestIsRead()
        {
            var host = new HostState();
            host.Write("ActiveTabName", "Fixed Income");
            host.Write("WorkspacePath", "w");
            // Unparseable profile-list JSON gives an empty map without stopping the other keys
            // from being read. No PopupComponents key is written, so that list is empty too.
            host.Write("ProfileLists", "{not json");
            host.Write("Tabs", "[{\"Name\":\"Fixed Income\"}]");

            var state = new ApplicationState(host);

            Assert.Empty(state.ProfileListMap);
            Assert.Equal("Fixed Income", Assert.Single(state.Tabs).Name);
            Assert.Empty(state.PopupComponents);
        }

        [Fact]
        public void AFirstLaunchHasEmptyPreferences()
        {
            var state = new ApplicationState(new HostState());

            Assert.Equal(string.Empty, state.ActiveTab);
            Assert.Equal(string.Empty, state.WorkspacePath);
            Assert.Empty(state.ProfileListMap);
            Assert.Empty(state.Tabs);
            Assert.Empty(state.PopupComponents);
        }

        [Fact]
        public void AMissingKeyReadsAsEmpty()
        {
            var host = new HostState();
            host.Write("Number", 3);

            // The one-argument Read is expected to give empty text both for a key holding a
            // non-string value and for an absent key.
            Assert.Equal(string.Empty, host.Read("Number"));
            Assert.Equal(string.Empty, host.Read("Absent"));
        }
    }
}
