// Stands in for Office, the host: the one short example that does Office's part. It makes the
// stand-in Application named on its command line (Excel with the program's =FDS worksheet functions,
// as Excel loads their add-in), registers the program's COI components from
// HookKeys.reg as the installer would, connects the program's add-in (and hands it the task pane
// factory), loads the ribbon the add-in gives, lists its commands, then reads ribbon commands or
// ActionIDs typed on standard input, one a line, and prints what each did. OneNote (onenote) loads the program's OneNote add-in instead.
using System;
using System.IO;
using BelreVo.Interop.CoiAddin;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using Extensibility;
using Microsoft.Win32;

namespace OfficeHost
{
    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            return Run(args, Console.In, Console.Out);
        }

        public static int Run(string[] args, TextReader input, TextWriter output)
        {
            var application = args.Length == 1 ? CreateApplication(args[0].ToLowerInvariant()) : null;
            if (application == null)
            {
                output.WriteLine("usage: OfficeHost excel|powerpoint|word|outlook|onenote");
                return 2;
            }
            if (application is Microsoft.Office.Interop.OneNote.Application)
            {
                return RunOneNote(application, input, output);
            }
            Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"));

            var addin = new OfficeAddinClass();
            Array custom = new object[0];
            addin.OnConnection(application, ext_ConnectMode.ext_cm_Startup, addin, ref custom);
            addin.CTPFactoryAvailable(new Microsoft.Office.Core.CTPFactoryClass());
            var director = (ICoiDirectorInternal)addin.GetCoiDirector();
            output.WriteLine("OfficeHost: " + director.Context.AppName + " " + director.Context.AppVersion + " connected the add-in");
            var ribbon = new Ribbon(addin, addin.GetCustomUI(RibbonId(args[0].ToLowerInvariant())), output);
            addin.OnStartupComplete(ref custom);
            ribbon.List();

            output.WriteLine("Type a ribbon command or an ActionID, one a line:");
            string line;
            while ((line = input.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length == 0 || ribbon.Click(line))
                {
                    continue;
                }
                output.WriteLine(director.PostEventIfComponentLoaded(new CoiEventImplClass { ActionID = line })
                    ? line + ": handled by the program's component for it"
                    : line + ": refused, no ribbon command or component of the program handles it");
            }

            addin.OnBeginShutdown(ref custom);
            addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            output.WriteLine("OfficeHost: add-in disconnected");
            return 0;
        }

        /// <summary>The stand-in application of the name; Excel with the add-in of the program's =FDS worksheet functions loaded.</summary>
        public static object CreateApplication(string name)
        {
            switch (name)
            {
                case "excel":
                    var excel = new Microsoft.Office.Interop.Excel.ApplicationClass();
                    BelreVo.Interop.OfficeInterop.FdsFunctions.Register(excel);
                    return excel;
                case "powerpoint": return new Microsoft.Office.Interop.PowerPoint.Application();
                case "word": return new Microsoft.Office.Interop.Word.Application();
                case "outlook": return new Microsoft.Office.Interop.Outlook.Application();
                case "onenote": return new Microsoft.Office.Interop.OneNote.Application();
                default: return null;
            }
        }

        /// <summary>
        /// OneNote loads the program's OneNote add-in (023), which has no COI director: only its ribbon's
        /// commands are taken.
        /// </summary>
        private static int RunOneNote(object application, TextReader input, TextWriter output)
        {
            var addin = new BelreVo.OneNote.OneNoteAddin();
            Array custom = new object[0];
            addin.OnConnection(application, ext_ConnectMode.ext_cm_Startup, addin, ref custom);
            output.WriteLine("OfficeHost: Microsoft OneNote 16.0 connected the add-in");
            var ribbon = new Ribbon(addin, addin.GetCustomUI("Microsoft.OneNote"), output);
            addin.OnStartupComplete(ref custom);
            ribbon.List();

            output.WriteLine("Type a ribbon command, one a line:");
            string line;
            while ((line = input.ReadLine()) != null)
            {
                line = line.Trim();
                if (line.Length != 0 && !ribbon.Click(line))
                {
                    output.WriteLine(line + ": refused, no ribbon command of the program handles it");
                }
            }

            addin.OnBeginShutdown(ref custom);
            addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            output.WriteLine("OfficeHost: add-in disconnected");
            return 0;
        }

        private static string RibbonId(string name)
        {
            switch (name)
            {
                case "excel": return "Microsoft.Excel.Workbook";
                case "powerpoint": return "Microsoft.PowerPoint.Presentation";
                case "word": return "Microsoft.Word.Document";
                default: return "Microsoft.Outlook.Explorer";
            }
        }

        /// <summary>
        /// Puts a registry file in the registry: its [HKEY_CURRENT_USER\...] keys and their "name"="value" strings.
        /// </summary>
        public static void Register(string registryFile)
        {
            const string currentUser = @"HKEY_CURRENT_USER\";
            RegistryKey key = null;
            foreach (var text in File.ReadAllLines(registryFile))
            {
                var line = text.Trim();
                if (line.StartsWith("[" + currentUser) && line.EndsWith("]"))
                {
                    key?.Close();
                    key = Registry.CurrentUser.CreateSubKey(line.Substring(currentUser.Length + 1, line.Length - currentUser.Length - 2));
                }
                else if (key != null && line.StartsWith("\"") && line.EndsWith("\""))
                {
                    var nameAndValue = line.Substring(1, line.Length - 2).Split(new[] { "\"=\"" }, 2, StringSplitOptions.None);
                    key.SetValue(nameAndValue[0], nameAndValue[1]);
                }
            }
            key?.Close();
        }
    }
}
