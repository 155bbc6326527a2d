using System;

namespace BelreVo.Platform.Application.ICS.General.Utilities
{
    /// <summary>
    /// 32-bit FNV-1a digest: Update adds bytes, DoFinal adds the last ones, Get32BitHash returns
    /// the four bytes of the hash.
    /// </summary>
    public class FnvMessageDigest
    {
        private const uint OffsetBasis = 2166136261;
        private const uint Prime = 16777619;

        private uint _hash = OffsetBasis;

        public void Update(byte[] bytes)
        {
            foreach (var b in bytes)
            {
                _hash = unchecked((_hash ^ b) * Prime);
            }
        }

        public void DoFinal()
        {
        }

        public void DoFinal(byte[] bytes)
        {
            Update(bytes);
            DoFinal();
        }

        public byte[] Get32BitHash()
        {
            return BitConverter.GetBytes(_hash);
        }

        public static int Create32BitHash(byte[] bytes)
        {
            var digest = new FnvMessageDigest();
            digest.DoFinal(bytes);
            return BitConverter.ToInt32(digest.Get32BitHash(), 0);
        }
    }
}
