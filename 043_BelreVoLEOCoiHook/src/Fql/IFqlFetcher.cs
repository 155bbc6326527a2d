/*
 * Gets FQL formula responses either synchronously or through a queue, and tells whether a formula
 * is still pending.
 */
namespace BelreVo.LEO.CoiHook.Fql
{
  public interface IFqlFetcher
  {
    IFqlResponse FetchSync(FdsFormula formula);

    void QueueAsync(FdsFormula formula);

    IFqlResponse FetchAsync(FdsFormula formula);

    bool IsPending(FdsFormula formula);
  }
}
