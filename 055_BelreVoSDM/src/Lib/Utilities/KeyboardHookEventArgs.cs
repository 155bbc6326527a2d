/*
 * Carries one low-level key-down message: hook code, message id and key value, plus a Handled flag
 * that subscribers set to swallow the key. KeyDown ORs the key value with the modifiers held at
 * construction, so A with Ctrl down gives Keys.A | Keys.Control.
 */
using System.Windows.Forms;
using BelreVo.SDM.Lib.Models;

namespace BelreVo.SDM.Lib.Utilities
{
    using System;
    using EvtaTra.Utilities;
    using EvtaTra.Utilities.ExtensionMethods;
    using WPF;
    using TypeExtensions = EvtaTra.Utilities.ExtensionMethods.TypeExtensions;

    public class KeyboardHookEventArgs : EventArgs
    {
        public KeyboardHookEventArgs(int code, int w, int l)
        {
            Code = code;
            W = w;
            L = l;
            Handled = false;

            var keyDownWithModifiers = L | (int)Control.ModifierKeys;
            KeyDown = (Keys)keyDownWithModifiers;
        }

        public int Code { get; private set; }

        public int W { get; private set; }

        public int L { get; private set; }

        public Keys KeyDown { get; private set; }

        public bool Handled { get; set; }
    }
}
