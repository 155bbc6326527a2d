// The program's environment (Environment), written from its callers; it answers from this machine.
// A standalone Office user has the Office add-ins without the workstation program beside them.
using System.IO;
using System.Runtime.InteropServices;
using BelreVo.Interop.FDSSettingsDLL;

namespace BelreVo.Interop.Environment
{
    [Guid("C61E8A37-4B2D-4F09-9D53-E7A1B8C4F026")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IEnvironmentManager
    {
        bool IsStandaloneOfficeUser { get; }
    }

    [Guid("2B94D6F1-7E3A-4C58-A1B7-0F8E5D3C9A62")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class EnvironmentManagerClass : IEnvironmentManager
    {
        private const string WorkstationProgram = "fendemex32.exe";

        public bool IsStandaloneOfficeUser
        {
            get
            {
                var programDir = new FDSFileLocationsClass().getFileLocationsDirectory("ProgramDir");
                return !File.Exists(Path.Combine(programDir, WorkstationProgram));
            }
        }
    }
}
