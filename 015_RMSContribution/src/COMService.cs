/*
 * Strips trailing NUL characters from strings passed in over COM, returning null unchanged.
 */
using System;

namespace RMSContribution
{
    public class COMService
    {
        public static String FixIncomingString(String incomingString)
        {
            if (incomingString == null)
            {
                return incomingString;
            }
            return incomingString.TrimEnd(new char[] { '\0' });
        }
    }
}
