/*
 * Classifies PcmMode values for SupportsHiLowMode.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General.PcmPlugin
{
    public static class PcmEnumExtensions
    {
        /// <summary>
        /// Three modes return true and ABS_MUTLI returns false. Any other value, including an
        /// undefined cast integer, throws ArgumentOutOfRangeException, so a new mode must be added
        /// here.
        /// </summary>
        public static bool SupportsHiLowMode(this PcmMode mode)
        {
            switch (mode)
            {
                case PcmMode.ABS_SINGLE_POINT:
                case PcmMode.ABS_SINGLE_RANGE:
                case PcmMode.IND_REL:
                {
                    return true;
                }
                case PcmMode.ABS_MUTLI:
                {
                    return false;
                }
                default:
                {
                    throw new ArgumentOutOfRangeException();
                }
            }
        }
    };
}
