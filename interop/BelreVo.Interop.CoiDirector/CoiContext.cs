using System;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.CoiDirector
{
    /// <summary>
    /// The Office application the director runs in.
    /// </summary>
    [ComVisible(true), Guid("826DBBF2-9646-4458-ABE0-A02A5A2350D9"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiContext
    {
        /// <summary>
        /// The host's Application object.
        /// </summary>
        [DispId(1)]
        object Application { get; }

        /// <summary>
        /// The host's Application.Name, e.g. "Microsoft Excel".
        /// </summary>
        [DispId(2)]
        string AppName { get; }

        /// <summary>
        /// The host's Application.Version, e.g. "16.0".
        /// </summary>
        [DispId(3)]
        string AppVersion { get; }

        [DispId(4)]
        bool IsExcel { get; }

        [DispId(5)]
        bool IsPowerPoint { get; }

        [DispId(6)]
        bool IsWord { get; }

        [DispId(7)]
        bool IsOutlook { get; }
    }

    /// <summary>
    /// Coclass interface of the context, the type ICoiDirectorInternal.Context hands out.
    /// </summary>
    [ComVisible(true), Guid("2E00D1A2-87DB-48BD-A941-0A41A0EC3A28")]
    public interface CoiContext : ICoiContext
    {
    }

    [ComVisible(true), Guid("BB3CC57A-9058-46FB-A219-8B8955BC56A1"), ClassInterface(ClassInterfaceType.None)]
    public class CoiContextClass : CoiContext
    {
        public CoiContextClass()
        {
        }

        /// <summary>
        /// Reads the name and version of the host once; which application it is follows from its name.
        /// </summary>
        public CoiContextClass(object application)
        {
            Application = application;
            dynamic app = application;
            AppName = Convert.ToString(app.Name);
            AppVersion = Convert.ToString(app.Version);
        }

        public object Application { get; private set; }
        public string AppName { get; private set; }
        public string AppVersion { get; private set; }
        public bool IsExcel => Names("Excel");
        public bool IsPowerPoint => Names("PowerPoint");
        public bool IsWord => Names("Word");
        public bool IsOutlook => Names("Outlook");

        private bool Names(string product) =>
            AppName != null && AppName.IndexOf(product, StringComparison.OrdinalIgnoreCase) >= 0;
    }
}
