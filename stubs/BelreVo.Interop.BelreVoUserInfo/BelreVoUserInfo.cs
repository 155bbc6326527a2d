// Stand-in for the maker's sign-in and user information service (BelreVoUserInfo), which this
// program cannot reach. The user is the one the workstation has signed in, as the workstation
// stand-in keeps it (stubs/data/BelreVoApp/signedin.json: UserName and Serial; no file, nobody);
// a test's own call to StandInSignIn.SignIn or SignOut changes it for the process.
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.BelreVoApp;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.BelreVoUserInfo
{
    /// <summary>
    /// The signed-in user of the stand-in: the workstation's, until a test's own call changes it.
    /// </summary>
    public static class StandInSignIn
    {
        static StandInSignIn()
        {
            var file = Path.Combine(StandInWorkstation.DataDirectory, "signedin.json");
            if (!File.Exists(file))
                return;
            var user = JObject.Parse(File.ReadAllText(file));
            SignIn((string)user["UserName"], (string)user["Serial"]);
        }

        public static string UserName { get; private set; }
        public static string Serial { get; private set; }
        public static bool IsSignedIn => UserName != null;

        public static void SignIn(string userName, string serial)
        {
            UserName = userName;
            Serial = serial;
        }

        public static void SignOut()
        {
            UserName = null;
            Serial = null;
        }
    }

    [Guid("1C7E4B92-5A3D-4F06-B8E2-9D0F6A3C7E15")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class BelreVoUserInfoClass
    {
        /// <summary>
        /// The user whose data is shown; the stand-in never shows another user's data.
        /// </summary>
        public void EffectiveUserInfo(out string userName, out string serial, out bool morphed)
        {
            ActualUserInfo(out userName, out serial);
            morphed = false;
        }

        public void ActualUserInfo(out string userName, out string serial)
        {
            userName = StandInSignIn.UserName;
            serial = StandInSignIn.Serial;
        }
    }
}
