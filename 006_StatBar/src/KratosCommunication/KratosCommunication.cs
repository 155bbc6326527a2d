/*
 * Builds text messages framed with ASCII control characters and appends them to a listener file
 * whose path is read from the current user's registry. UpdateSidebarOutput joins a mode flag, an
 * identifier list and a formula list. CreateAndSendMessageToKratos wraps that body in a header of
 * format code, process id, seconds timestamp and a per-process message counter.
 * WriteToKratosListener appends the ASCII bytes under a byte-range lock, retrying when an attempt
 * throws. Once a non-null path has been read from the registry, it is reused without reading the
 * registry again.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using Microsoft.Win32;

namespace KratosCommunication
{
    public static class KratosConstants
    {
        public static String progPID = System.Diagnostics.Process.GetCurrentProcess().Id.ToString();

        /// <summary>
        /// Record, group and unit separators. The unit separator opens and closes each whole
        /// message, so it must not appear inside any field.
        /// </summary>
        public static String MESSAGE_ARG_SEP = "\u001E";
        public static String MESSAGE_GROUP_SEP = "\u001D";
        public static String MESSAGE_DELIMITER = "\u001F";

        public static String UPDATE_FQL_CODE = "4";

        /// <summary>
        /// Upper bound on lock-and-write attempts, with 10 ms between attempts, so about 100 ms of
        /// waiting at most.
        /// </summary>
        public static int NumFileWriteTries = 10;

        public static String ListenerRegKey = @"Software\BelreVo\OnDemand\SideBar\ListenerPath";
        public static String ErrorOne = "Registry Key unset.";
        public static String ErrorTwo = "Registry Key has no value.";
        public static String ErrorThree = "Listener File does not exist.";
        public static String ErrorFour = "Cannot open Listener File.";

        public static String MessageFormat = "1";
    }

    class KratosCommunication
    {
        /// <summary>
        /// Static counter shared by every message from this process; the first message gets id "1".
        /// </summary>
        private static int MESSAGEID = 0;
        private static String KRATOSLISTENERPATH = null;

        public static int UpdateSidebarOutput(bool isFQL, String ListOfIDs, String ListOfFormulas)
        {
            // Uppercase literals are used rather than bool.ToString, which would give "True" or
            // "False".
            String isFQLStr; if (isFQL) { isFQLStr = "TRUE"; }
            else { isFQLStr = "FALSE"; }

            // Example: isFQL true, ids "A" and formulas "B" give the body "4", RS, "TRUE", RS,
            // "A", RS, "B".
            return CreateAndSendMessageToKratos(KratosConstants.UPDATE_FQL_CODE +
                                                KratosConstants.MESSAGE_ARG_SEP +
                                                isFQLStr +
                                                KratosConstants.MESSAGE_ARG_SEP +
                                                ListOfIDs +
                                                KratosConstants.MESSAGE_ARG_SEP +
                                                ListOfFormulas);
        }

        private static String GetMessageID() { MESSAGEID++; return MESSAGEID.ToString(); }

        private static String GetListenerPath()
        {
            if (KRATOSLISTENERPATH == null)
            {
                RegistryKey rk = Registry.CurrentUser.OpenSubKey(KratosConstants.ListenerRegKey);
                if (rk == null) return null;

                // An empty name reads the key's default (unnamed) value.
                KRATOSLISTENERPATH = (String)rk.GetValue("");
                if (KRATOSLISTENERPATH == null) return null;

                if (!File.Exists(KRATOSLISTENERPATH)) return null;
            }

            return KRATOSLISTENERPATH;
        }

        /// <summary>
        /// Frame layout: US, "1", GS, pid, GS, seconds, GS, id, GS, body, US.
        /// </summary>
        private static int CreateAndSendMessageToKratos(String message) { return WriteToKratosListener(KratosConstants.MESSAGE_DELIMITER + KratosConstants.MessageFormat + KratosConstants.MESSAGE_GROUP_SEP + KratosConstants.progPID + KratosConstants.MESSAGE_GROUP_SEP + GetCurrentCTime() + KratosConstants.MESSAGE_GROUP_SEP + GetMessageID() + KratosConstants.MESSAGE_GROUP_SEP + message + KratosConstants.MESSAGE_DELIMITER); }

        private static String GetCurrentCTime()
        {
            // Seconds since the Unix epoch, taken from the local clock rather than UTC, with the
            // fraction dropped by the cast.
            long tInSec = (long)(System.DateTime.Now - new System.DateTime(1970, 1, 1)).TotalSeconds;
            return tInSec.ToString();
        }

        private static int WriteToKratosListener(String rawMessage)
        {
            String listenerPath = GetListenerPath();
            if (listenerPath == null) return 1;

            // FileShare.ReadWrite lets the listener keep the file open while this process appends
            // to it.
            FileStream fs = new FileStream(listenerPath, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
            if (fs == null) return 2;

            ASCIIEncoding ascii = new ASCIIEncoding();
            for (int i = 0; i < KratosConstants.NumFileWriteTries; i++)
            {
                try
                {
                    // Lock throws if another process holds an overlapping range; the catch below
                    // then sleeps and the loop tries again.
                    fs.Lock(0, 8096);
                    // ASCIIEncoding replaces non-ASCII characters with '?', so byte count equals
                    // character count.
                    fs.Write(ascii.GetBytes(rawMessage), 0, ascii.GetByteCount(rawMessage));

                    fs.Unlock(0, 8096);
                    fs.Flush();
                }
                catch { Thread.Sleep(10); continue; }

                // Reached only when the write succeeded, ending the retries.
                break;
            }

            fs.Close();
            
            return 0;
        }
    }
}
