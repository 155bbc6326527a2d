/*
 * Raised when an XML file yields no root element; the message carries the file path.
 */
using System;

namespace DMUtilities
{
    public class RootElementNotFoundException : Exception
    {
        public RootElementNotFoundException(string filePath):
            base("Failed to obtain root element from XML file with path:" + filePath)
        {}
    }
}
