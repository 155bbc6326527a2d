using System.Diagnostics.Contracts;
using System.Linq.Expressions;
using System.Reflection;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Provides for static analysis of LINQ Expression structures.
    /// </summary>
    public static class ExpressionAnalysis
    {
        /// <summary>
        /// Determines whether the specified expression uses a simple property accessor as it's body.  For example a 
        /// LambdaExpression representing x => x.Foo is a simple property accessor    
        /// <code>
        /// f => f.Foo
        /// </code>    
        /// whereas x => x.ToString() is not.
        /// </summary>
        /// <typeparam name="TIn">the input type of the expression</typeparam>
        /// <typeparam name="TOut">the return type of the expression</typeparam>
        /// <param name="expression">the expression to analyze</param>
        /// <returns>true if the specified expression is a simple property accessor, false otherwise.</returns>
        [Pure]
        public static bool IsSimplePropertyAccessor<TIn, TOut>(Expression<System.Func<TIn, TOut>> expression)
        {
            Contract.Requires(expression != null);
            var memberExpression = expression.Body as MemberExpression;

            // Only a member access directly on a parameter qualifies; x => x.A.B has a member
            // expression as its target and is rejected.
            var parameterExpression = memberExpression == null ? null : memberExpression.Expression as ParameterExpression;
            // Fields are rejected by the PropertyInfo check; parameter names are compared because
            // Expression parameters are matched by instance rather than name elsewhere.
            return parameterExpression != null && expression.Parameters[0].Name == parameterExpression.Name && memberExpression.Member is PropertyInfo;
        }
    }
}
