using EvtaTra.Utilities;
using Xunit;

namespace DMUtilities.Tests
{
    public class MainThreadExecutorTests
    {
        /// <summary>
        /// What goes through the main thread's executor (108's product cleanup as the add-in
        /// disconnects, 051's menus) has run on Office's thread when SyncExecute returns there.
        /// </summary>
        [Fact]
        public void SyncExecute_OnTheMainThreadRunsTheActionBeforeItReturns() => Sta.Run(() =>
        {
            var ran = false;
            MainThreadExecutor.SyncExecute(() => ran = true);
            Assert.True(ran);
        });
    }
}
