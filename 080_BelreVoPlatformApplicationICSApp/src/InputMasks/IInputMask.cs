using System;
using System.Windows;

using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.InputMasks
{
    /// <summary>
    /// Turns raw input text into its masked form; the result is a new string.
    /// </summary>
    public interface IInputMask
    {
        /// <summary>
        /// Masks the input.
        /// </summary>
        /// <param name="input">The input.</param>
        String Mask(String input);
    }
}
