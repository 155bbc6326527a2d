/*
 * Converts one protobuf Value cell into a plain C# value: a bool, a double for any number, a
 * string, or null for NullValue. Any other kind, such as a struct, a list or an unset value,
 * throws, so the Stach readers fail on nested cells instead of passing them through.
 */
using BelreVo.Protobuf.Stach.V2;
using BelreVo.Utilities.Atlas;
using Google.Protobuf.WellKnownTypes;
using System;

namespace BelreVo.LEO.CoiHook.Stach
{
    public static class StachUtils
    {
        public static object QuickGetCSharpValue(Google.Protobuf.WellKnownTypes.Value val)
        {
            switch (val.KindCase)
            {
                case Google.Protobuf.WellKnownTypes.Value.KindOneofCase.BoolValue:
                    return val.BoolValue;
                case Google.Protobuf.WellKnownTypes.Value.KindOneofCase.NullValue:
                    return null;
                case Google.Protobuf.WellKnownTypes.Value.KindOneofCase.NumberValue: 
                    return val.NumberValue;
                case Google.Protobuf.WellKnownTypes.Value.KindOneofCase.StringValue:
                    return val.StringValue;
                default:
                    throw new Exception("Invalid data type in table value: " + val.KindCase);
            }
        }
    }
}
