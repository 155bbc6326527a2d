/*
 * Event data that carries a single operation string, fixed at construction.
 */
using System;

public class DownloaderActionEventArgs : EventArgs
{
    public DownloaderActionEventArgs(string op)
    {
        Operation = op;
    }

    public string Operation { get; private set; }
}
