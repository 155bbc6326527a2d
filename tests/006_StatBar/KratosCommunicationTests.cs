/*
 * Checks that one UpdateSidebarOutput call appends one message to the file named by the listener
 * registry key. The message fields must carry the caller's process ID and the given identifiers
 * and formula.
 */
using System;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace StatBar.Tests
{
    /// <summary>
    /// The status bar's Insert hands its identifiers and formulas to the workstation (Kratos): a
    /// message appended to the listener file that the registry names.
    /// </summary>
    public class KratosCommunicationTests
    {
        [Fact]
        public void TheOutputIsAppendedToTheListenerFileAsOneMessage()
        {
            string listener = Path.GetTempFileName();
            try
            {
                // The listener path is stored as the key's unnamed default value, and the finally
                // block deletes the whole key again.
                using (var key = Registry.CurrentUser.CreateSubKey(KratosCommunication.KratosConstants.ListenerRegKey))
                    key.SetValue("", listener);

                Assert.Equal(0, KratosCommunication.KratosCommunication.UpdateSidebarOutput(true, "IBM\u001AACME-US", "P_PRICE(0)"));

                string[] message = File.ReadAllText(listener).Trim('\u001F').Split('\u001D');
                Assert.Equal("1", message[0]);
                Assert.Equal(System.Diagnostics.Process.GetCurrentProcess().Id.ToString(), message[1]);
                Assert.Equal("1", message[3]);
                Assert.Equal(new[] { "4", "TRUE", "IBM\u001AACME-US", "P_PRICE(0)" }, message[4].Split('\u001E'));
            }
            finally
            {
                Registry.CurrentUser.DeleteSubKeyTree(KratosCommunication.KratosConstants.ListenerRegKey, false);
                File.Delete(listener);
            }
        }
    }
}
