/*
 * Declares a COM-visible interface through which a single string command is passed in and a string
 * reply is returned.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.QRLib;
using log4net.Core;
using BelreVo.Platform.Browser;

namespace BelreVo.QRLib.Service
{
    [ComVisible(true)]
    [Guid("baa4f711-1b87-4217-9b3c-36b133e22aef")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IFctCommand
    {
        string FctCommand(string stCommand);
    }
}
