namespace EvtaTra.Utilities
{
    /// <summary>
    /// What a COM server's message filter answers to an incoming call (SERVERCALL_*).
    /// </summary>
    public enum UIRemoteCallFromComServerReturn
    {
        SERVERCALL_ISHANDLED = 0,
        SERVERCALL_REJECTED = 1,
        SERVERCALL_RETRYLATER = 2
    }

    /// <summary>
    /// What RetryRejectedCall answers: retry at once, or cancel the call (-1).
    /// </summary>
    public enum IOleMessageFilterConstants
    {
        Retry = 99,
        Cancel = -1
    }

    /// <summary>
    /// What MessagePending answers (PENDINGMSG_*).
    /// </summary>
    public enum MessagePendingConstants
    {
        PENDINGMSG_CANCELCALL = 0,
        PENDINGMSG_WAITNOPROCESS = 1,
        PENDINGMSG_WAITDEFPROCESS = 2
    }
}
