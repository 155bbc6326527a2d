using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows;
using EvtaTra.Utilities;
using BelreVo.SDM.Lib.Models;

namespace BelreVo.SDM.Lib.Utilities
{
    /// <summary>
    /// The named pipe a running manager listens on: a later launch forwards its link here
    /// (LinkNavigateEventArgs.ForwardArgsToNamedPipe) and this instance navigates to it.
    /// </summary>
    public static class SdmPipeServer
    {
        public const string PipeName = "BelreVo.SDM.LinkPipe";

        private static Thread _listener;

        /// <summary>Starts listening on a background thread; a second call does nothing.</summary>
        public static void Start()
        {
            if (_listener != null)
            {
                return;
            }

            _listener = new Thread(Listen) { IsBackground = true, Name = "SdmPipeServer" };
            _listener.Start();
        }

        private static void Listen()
        {
            while (true)
            {
                try
                {
                    using (var server = new NamedPipeServerStream(PipeName, PipeDirection.In))
                    {
                        server.WaitForConnection();
                        string message;
                        // The sender writes with Encoding.Default, so it is read back the same way.
                        using (var reader = new StreamReader(server, Encoding.Default))
                        {
                            message = reader.ReadToEnd();
                        }

                        // The sender joins the arguments with spaces (ToOriginalString); each
                        // argument starts with its "/name:" prefix.
                        var args = new LinkNavigateEventArgs(Regex.Split(message.Trim(), @" (?=/[A-Za-z]+:)"));
                        Application.Current?.Dispatcher.BeginInvoke(new Action(() => WPF.AppEnvironment.Instance.NavigateSdmLink(args)));
                    }
                }
                catch (Exception e)
                {
                    Logger.LogError("Failed to read a link from the named pipe " + PipeName, e);
                    return;
                }
            }
        }
    }
}
