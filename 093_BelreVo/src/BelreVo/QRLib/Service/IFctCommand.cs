/*
 * COM-visible IUnknown interface with a fixed GUID that takes one command string and returns a
 * string.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.QRLib.Service
{
    [Guid("baa4f711-1b87-4217-9b3c-36b133e22aef")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[ComVisible(true)]
    public interface IFctCommand
    {
        string FctCommand(string stCommand);
    }
}
