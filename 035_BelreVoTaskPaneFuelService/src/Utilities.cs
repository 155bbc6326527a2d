/*
 * Holds two static helpers: a logged wrapper around the Atlas WinApi AllowSetForegroundWindow
 * call, and a stack-frame method lookup.
 */
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.TaskPane.FuelService
{
    class Utilities
    {
        public static void AllowSetForegroundWindow()
        {
            try
            {
                BelreVo.Utilities.Atlas.WinApi.AllowSetForegroundWindow(-1);
            }
            catch (Exception e)
            {
                FuelServiceLogger.Error(e);
            }
        }
        public static System.Reflection.MethodBase GetMethodBase(int stackFrameIndex)
        {
            var st = new System.Diagnostics.StackTrace();
            // An index past the last frame is clamped to the last one: with 5 frames, index 9
            // becomes 4. Index 0 is this method itself.
            if (stackFrameIndex > st.FrameCount - 1 && st.FrameCount > 0) stackFrameIndex = st.FrameCount - 1;
            var sf = st.GetFrame(stackFrameIndex);
            return sf.GetMethod();
        }
    }

}
