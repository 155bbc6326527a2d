namespace BelreVo.Interop.Browser
{
    using System;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Functions that a component offers by name, such as a toolbar's quick actions.
    /// </summary>
    [ComVisible(true), Guid("6E3B1F92-48D7-4C05-A1E6-9D2C7B40F5A8"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IFunctionSupport
    {
        /// <summary>
        /// Runs the named function with its arguments and returns its result.
        /// </summary>
        object Execute(string functionName, object arguments);

        /// <summary>
        /// The names of the functions offered.
        /// </summary>
        Array GetSupportedFunctions();
    }
}
