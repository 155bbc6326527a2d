/*
 * Turns a RelativeCalculationMethod into its FQL argument text. Subtraction and Division become a
 * quoted letter, and IndexValue becomes an empty string.
 */
namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation
{
    using System;
    using System.Diagnostics.Contracts;
    
    public static class RelativeCalculationMethodExtensions
    {
        public static string FqlString(this RelativeCalculationMethod thisParam)
        {
            switch (thisParam)
            {
                case RelativeCalculationMethod.Subtraction:
                    return "'S'";
                case RelativeCalculationMethod.Division:
                    return "'D'";
                case RelativeCalculationMethod.IndexValue:
                    return string.Empty;
                default:
                    // Any other value, such as an undefined integer cast to the enum, throws
                    // instead of emitting an argument.
                    throw new ArgumentOutOfRangeException("thisParam");
            }
        }
    }
}
