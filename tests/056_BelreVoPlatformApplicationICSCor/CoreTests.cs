/*
 * Tests core utilities. Atlas logger output goes to a log folder named in the registry and stops
 * once InProductionCode is false. Comparers are built from delegates, and computed and transformed
 * properties follow their source. Each logger test gets a fresh temp folder, set as LogsDir before
 * any logging. Dispose removes the value and the folder and sets the static flag back to true.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using Xunit;

namespace BelreVo.Platform.Application.ICS.Core.Tests
{
    public class AtlasLoggerTests : IDisposable
    {
        private const string FileLocations = @"Software\BelreVo\FileLocations";
        /// <summary>
        /// The "N" format gives 32 hex digits without hyphens, so each test instance gets its own
        /// folder.
        /// </summary>
        private readonly string _logs = Path.Combine(Path.GetTempPath(), "ics-core-logs-" + Guid.NewGuid().ToString("N"));

        public AtlasLoggerTests()
        {
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(FileLocations))
                key.SetValue("LogsDir", _logs);
        }

        public void Dispose()
        {
            // InProductionCode is static and the test sets it to false, so it must be restored or
            // later tests would log nothing.
            AtlasLogger.InProductionCode = true;
            using (var key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(FileLocations))
                key.DeleteValue("LogsDir", false);
            if (Directory.Exists(_logs))
                Directory.Delete(_logs, true);
        }

        /// <summary>
        /// Gives an empty string when no log exists yet, so Contains fails with a clear message and
        /// DoesNotContain still passes.
        /// </summary>
        private string LogText => File.Exists(Path.Combine(_logs, "Atlas.log")) ? File.ReadAllText(Path.Combine(_logs, "Atlas.log")) : string.Empty;

        [Fact]
        public void MessagesReachTheAtlasLogOnlyInProductionCode()
        {
            AtlasLogger.Warn("chart fetch slow");
            AtlasLogger.Error("chart fetch failed", new InvalidOperationException("no data"));
            AtlasLogger.InProductionCode = false;
            AtlasLogger.Error("silenced outside production");

            Assert.Contains("chart fetch slow", LogText);
            Assert.Contains("chart fetch failed", LogText);
            // The exception's message is written along with the error text.
            Assert.Contains("no data", LogText);
            Assert.DoesNotContain("silenced outside production", LogText);
        }
    }

    public class DelegateComparerTests
    {
        [Fact]
        public void EqualityAndHashDelegatesDriveHashedCollections()
        {
            // The hash uses uppercase so that strings equal by case-insensitive comparison get
            // equal hashes. HashSet checks hashes before calling Equals.
            var comparer = DelegateEqualityComparer.Create<string>(
                (x, y) => string.Equals(x, y, StringComparison.OrdinalIgnoreCase),
                s => s.ToUpperInvariant().GetHashCode());
            var set = new HashSet<string>(new[] { "ACME-US", "acme-us", "GLOBEX-US" }, comparer);

            // "ACME-US" and "acme-us" collapse into one entry, so three inputs leave 2.
            Assert.Equal(2, set.Count);
            Assert.True(((IEqualityComparer)comparer).Equals("Globex-US", "GLOBEX-US"));
        }

        [Fact]
        public void EqualityDelegateAloneStillFindsEqualItems()
        {
            // Only an equality delegate is given. Items are equal when their last digits match.
            var comparer = DelegateEqualityComparer.Create<int>((x, y) => x % 10 == y % 10);

            // 11 and 21 match 1, and 12 matches 2. Distinct keeps the first of each group, giving
            // 1 and 2.
            Assert.Equal(new[] { 1, 2 }, new[] { 1, 11, 2, 21, 12 }.Distinct(comparer).ToArray());
        }

        [Fact]
        public void ComparisonDelegateOrdersTypedAndUntypedLists()
        {
            // The delegate returns a negative number when x is shorter. The same comparer serves
            // List<string>.Sort and ArrayList.Sort, so it works with both the generic and the
            // non-generic sort.
            var byLength = new ComparisonComparer<string>((x, y) => x.Length - y.Length);
            var typed = new List<string> { "ccc", "a", "bb" };
            var untyped = new ArrayList { "ccc", "a", "bb" };

            typed.Sort(byLength);
            untyped.Sort(byLength);

            Assert.Equal(new[] { "a", "bb", "ccc" }, typed);
            Assert.Equal(new object[] { "a", "bb", "ccc" }, untyped.ToArray());
        }
    }

    public class ObservablePropertyTests
    {
        private class Model : ObservableObject
        {
            public readonly ObservableProperty<int> Price;
            public readonly ComputedProperty<int> Doubled;

            public Model()
            {
                Price = CreateProperty("Price", 10);
                Doubled = ComputeProperty("Doubled", () => Price.Value * 2);
                // Registers Price as a source of Doubled, so a change to Price recomputes Doubled
                // and raises its change.
                Doubled.AddDependency(this, "Price");
            }

            public void SetPrice(int price) => Price.Value = price;
        }

        private class View : ObservableObject
        {
            public readonly TransformedProperty<int, string> Label;

            public View(Model model)
            {
                // Label watches the model's Price and maps it to "$" plus the number.
                Label = TransformProperty<int, string>("Label", model, p => "$" + p, "Price");
            }
        }

        [Fact]
        public void ComputedAndTransformedPropertiesFollowTheirSource()
        {
            var model = new Model();
            var view = new View(model);
            var changes = new List<string>();
            model.PropertyChanged += (s, e) => changes.Add(e.PropertyName);

            // With 15, Doubled becomes 30 and Label becomes "$15".
            model.SetPrice(15);

            Assert.Equal(30, model.Doubled.Value);
            Assert.Equal("$15", view.Label.Value);
            Assert.Contains("Doubled", changes);
        }
    }
}
