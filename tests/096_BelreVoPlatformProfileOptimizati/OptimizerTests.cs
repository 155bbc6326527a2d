/*
 * Follows Optimizer's process-wide state through one test. It reads the private static
 * requestedProfiles dictionary by reflection to count the starts recorded for each profile name,
 * with 0 for an absent name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Xunit;

namespace BelreVo.Platform.ProfileOptimization.Tests
{
    public class OptimizerTests
    {
        private static int Requested(string profileName)
        {
            var requested = (Dictionary<string, int>)typeof(Optimizer).GetField("requestedProfiles", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            return requested.TryGetValue(profileName, out var count) ? count : 0;
        }

        /// <summary>
        /// The optimizer's state is the process's: one test follows it from start to end.
        /// </summary>
        [Fact]
        public void ProfilesStartOnlyAfterTheFirstDirectoryIsSet_AndAtMostThreeTimesAName()
        {
            var first = Path.Combine(Path.GetTempPath(), "Profiles" + Guid.NewGuid().ToString("N"));
            var second = first + "-second";

            // A start made before any directory is set records nothing.
            new Optimizer().StartProfile("before");
            Assert.Equal(0, Requested("before"));

            new Optimizer().SetProfileDir(first);
            // Only the first SetProfileDir takes effect and creates its folder; the second creates
            // none.
            new Optimizer().SetProfileDir(second);
            Assert.True(Directory.Exists(first));
            Assert.False(Directory.Exists(second));

            var optimizer = new Optimizer();
            // Five starts of one name are capped at three. 'word' is counted separately, at one.
            for (var i = 0; i < 5; i++)
            {
                optimizer.StartProfile("excel");
            }
            new Optimizer().StartProfile("word");
            Assert.Equal(3, Requested("excel"));
            Assert.Equal(1, Requested("word"));
        }
    }
}
