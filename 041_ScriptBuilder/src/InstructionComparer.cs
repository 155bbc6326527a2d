/*
 * Instructions are equal when ticker symbol and component Guid text match, whatever their other
 * fields; the hash adds both string hashes, consistent with that equality.
 */
using System.Collections.Generic;

namespace ScriptBuilder
{
    public class InstructionComparer : IEqualityComparer<Instruction>
    {
        public bool Equals(Instruction x, Instruction y)
        {
            return x.TickerSymbol == y.TickerSymbol && x.CompGuid == y.CompGuid;
        }

        public int GetHashCode(Instruction obj)
        {
            return obj.TickerSymbol.GetHashCode() + obj.CompGuid.GetHashCode();
        }
    }
}
