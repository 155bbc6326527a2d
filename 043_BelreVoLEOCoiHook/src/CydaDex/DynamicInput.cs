/*
 * Holds one formula input as either an Excel Range or a set string. Type records which constructor
 * was used, and the other property stays null.
 */
using Microsoft.Office.Interop.Excel;
using System;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public class DynamicInput
    {
        public enum InputType
        {
            Range,
            Set
        }

        public InputType Type { get; }
        public Range Range { get; }
        public string Set { get; }

        public DynamicInput(Range input)
        {
            Type = InputType.Range;
            Range = input;
        }

        public DynamicInput(string input)
        {
            Type = InputType.Set;
            Set = input;
        }
    }
}
