/*
 * Entry point for text commands. The first call creates one shared implementation object and a
 * relay command that forwards button ids to it. Every call passes the command text on and returns
 * its result string.
 */
using BelreVo.QRLib.Data;
using BelreVo.Interop.DataService;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Presentation;
using BelreVo.QRLib.Report;
using BelreVo.QRLib.Service;
using BelreVo.QRLib.UI;
using SyneTia;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Input;
using Clipboard = System.Windows.Clipboard;
using STAThreadAttribute = System.STAThreadAttribute;
using BelreVo.Platform.DataServices;

namespace QuickReportUI
{
    #region QRUIApp class
    public class QRUIApp : WpfComponentApplication, IFctCommand
    {
        /// <summary>
        /// Static and shared by every instance and call; created on the first FctCommand.
        /// </summary>
        private static QRUIAppImpl app = null;

        /// <summary>
        /// Null until the first command arrives; after that it routes its parameter to Forward on
        /// the shared implementation.
        /// </summary>
        public static ICommand forwardCommand;

        public string FctCommand(string stCommand)
        {
            FctCommand(stCommand, out string stResult);
            return stResult;
        }

        public static void FctCommand(string stCommand, out string stResult)
        {
            if (app == null)
            {
                app = new QRUIAppImpl();
                forwardCommand = new RelayCommand(param => app.Forward(param));
            }
            app.FctCommand(stCommand, out stResult);
        }
    }
    #endregion QRUIApp class
}
