/*
 * Binds a method to its arguments now and returns a parameterless Action that calls it later with
 * those same values.
 */
using System;

namespace ScriptBuilder
{
    public static class Curryer
    {
        public static Action Curry<T>(Action<T> method, T param) => () => method(param);

        public static Action Curry2<T, U>(Action<T, U> method, T param1, U param2) => () => method(param1, param2);

    }

}
