// Compiled into every C# test project (tests/Directory.Build.props).
using System;
using System.Threading;

/// <summary>
/// Runs a test body on a single-threaded apartment thread, as Office's add-ins run.
/// </summary>
internal static class Sta
{
    public static void Run(Action body)
    {
        Exception failure = null;
        var thread = new Thread(() =>
        {
            try
            {
                body();
            }
            catch (Exception e)
            {
                failure = e;
            }
        });
        thread.SetApartmentState(ApartmentState.STA);
        thread.Start();
        thread.Join();
        if (failure != null)
            throw new Exception("The STA body failed", failure);
    }
}
