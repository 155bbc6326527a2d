namespace BelreVo.Chronos.Services.Monitoring
{
    /// <summary>
    /// Tells the host whether a snapshot was taken or the previous one no longer applies.
    /// </summary>
    public enum AppointmentSnapshotAction
    {
        Taken = 0,
        Invalidate = 1,
        // The sidebar's name for it.
        Take = Taken
    }
}
