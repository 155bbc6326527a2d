using System;
using System.Collections.Generic;
using Xunit;

namespace BelreVo.TaskPane.Widgets.Tests
{
    /// <summary>
    /// The widgets' messages reach the host's logger (the status bar's message writer), a line each;
    /// without a host logger they go to the sidebar's log only.
    /// </summary>
    public class UtilitiesTests : IDisposable
    {
        private class HostLogger : Utilities.ILogger
        {
            public readonly List<string> Lines = new List<string>();

            public void WriteMessage(string message) => Lines.Add(message);
        }

        public void Dispose() => Utilities.Logger = null;

        [Fact]
        public void MessagesAndErrorsReachTheHostLoggerALineEach()
        {
            Utilities.LogMessage("lost before the host is set");
            var host = new HostLogger();
            Utilities.Logger = host;

            Utilities.LogMessage("Formula list loaded");
            Utilities.LogError("Insert failed", new InvalidOperationException("no workbook"));
            Utilities.LogError(new Exception(""));

            Assert.Equal(new[] { "Formula list loaded\n", "Insert failed\n", "no workbook\n" }, host.Lines);
        }
    }
}
