/*
 * Turns a FileInfo construction failure into a null result plus an ArgumentException that names
 * the path and wraps the original exception, so callers test the result rather than catch.
 */
using System;
using System.IO;

namespace BelreVo.Platform.Application.ICS.IO
{
    public class PcPath
    {
        public static FileInfo TryParseFileInfo(string filePath, out Exception error)
        {
            error = null;

            try
            {
                return new FileInfo(filePath);
            }
            catch (Exception e)
            {
                error = new ArgumentException(String.Format("Invalid file path: '{0}'.\nReason: '{1}'", filePath, e.Message), e);
            }

            return null;
        }
    }
}
