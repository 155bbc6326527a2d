namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Does nothing! A <see cref="FunctionNotary"/> that registers no functions.
    /// </summary>
    public class NullFunctionNotary : FunctionNotary
    {
        /// <summary>
        /// Nothing is registered: the notary leaves the registry unchanged.
        /// </summary>
        public void RegisterFunctionsWithRegistry(FunctionRegistry registry)
        {
        }

        public void RegisterPromiseFunctionsWithRegistry(PromiseFunctionRegistry registry)
        {
        }
    }
}
