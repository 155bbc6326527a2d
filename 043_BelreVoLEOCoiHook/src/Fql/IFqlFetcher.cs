namespace BelreVo.LEO.CoiHook.Fql
{
  public interface IFqlFetcher
  {
    /// <summary>
    /// Fetches a formula's result now; QueueAsync starts a fetch that completes later.
    /// </summary>
    IFqlResponse FetchSync(AlvatecFormula formula);

    void QueueAsync(AlvatecFormula formula);

    IFqlResponse FetchAsync(AlvatecFormula formula);

    bool IsPending(AlvatecFormula formula);
  }
}
