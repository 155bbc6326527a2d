namespace System.Diagnostics.CodeAnalysis
{
    /// <summary>
    /// Specifies that the return value is not null when the parameter named by <see cref="ParameterName"/> is not null.
    /// </summary>
    [AttributeUsage(AttributeTargets.Parameter | AttributeTargets.Property | AttributeTargets.ReturnValue, AllowMultiple = true, Inherited = false)]
    public sealed class NotNullIfNotNullAttribute : Attribute
    {
        /// <summary>
        /// Supplies this attribute on a framework that lacks it, beside <see cref="NotNullWhenAttribute"/>.
        /// </summary>
        public NotNullIfNotNullAttribute(string parameterName)
        {
            ParameterName = parameterName;
        }

        /// <summary>
        /// Gets the name of the parameter the return value's nullness follows.
        /// </summary>
        public string ParameterName { get; }
    }
}
