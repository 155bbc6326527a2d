namespace ZalleVia
{
    /// <summary>
    /// Wrapper for Fuel API calls, which can be mocked.
    /// </summary>
    public class AlvatecApiWrapper : IAlvatecApiWrapper
    {
        /// <inheritdoc />
        public bool IsOnline()
        {
            // Forwards to the static Fuel API so callers depending on the interface can substitute
            // a fake.
            return BelreVo.TaskPane.FuelService.FdsApi.IsOnline();
        }
    }
}
