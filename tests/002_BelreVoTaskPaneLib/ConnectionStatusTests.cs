/*
 * Checks that a context manager passes a connection change on to the handler it holds. Manager is
 * a minimal subclass that puts one Handler in its handler list, and Handler only records the
 * IsConnected value it is given. The test points Globals at a new Word application, raises the
 * change through the manager with no sender, and reads back what the handler recorded. Globals is
 * process-wide, so its host is saved first and restored in finally for the tests that follow.
 */
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Office;
using Xunit;

namespace BelreVo.TaskPane.Lib.Tests
{
    using Word = Microsoft.Office.Interop.Word;

    /// <summary>
    /// A change of the connection, as the monitor reports it to a context manager, with Word (the
    /// stand-in) as the host; the host the process had before is given back afterwards.
    /// </summary>
    public class ConnectionStatusTests
    {
        private class Manager : ContextManagerBase
        {
            /// <summary>
            /// Adding to the base class's handler list here is the only way the handler joins,
            /// since Handler.Register does nothing.
            /// </summary>
            public Manager(IContextHandler handler) { _contextHandlers.Add(handler); }
            public override void OnBufferSelectionChanged(object sender, SelectionChangedEventArgs e) { }
            protected override void ConnectToApplication() { }
            protected override void DisconnectFromApplication() { }
            public override bool IsSuspended { get; set; }
            public override void ForceContextRefresh() { }
        }

        private class Handler : IContextConnectionChangedHandler
        {
            /// <summary>
            /// Null until a change arrives, so Assert.True fails both when no call came and when
            /// false was passed.
            /// </summary>
            public bool? IsConnected;
            public void Register(ContextManagerBase contextManager) { }
            public void Unregister(ContextManagerBase contextManager) { }
            public void HandleConnectionStatusChanged(ContextManagerBase contextManager, ConnectionStatusChangedEventArgs e) { IsConnected = e.IsConnected; }
        }

        [Fact]
        public void GoingOnlineReachesTheHandlersInWord()
        {
            var application = Globals.OfficeApplication;
            var info = Globals.OfficeAppInfo;
            try
            {
                Globals.InitializeOfficeApplication(new Word.ApplicationClass());
                var handler = new Handler();

                new Manager(handler).OnConnectionStatusChanged(null, new ConnectionStatusChangedEventArgs { IsConnected = true });

                Assert.True(handler.IsConnected);
            }
            finally
            {
                Globals.OfficeApplication = application;
                Globals.OfficeAppInfo = info;
            }
        }
    }
}
