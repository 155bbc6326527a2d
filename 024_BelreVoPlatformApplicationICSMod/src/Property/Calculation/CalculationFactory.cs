/*
 * Maps the Id of a CalculationDefinition to a new calculation object. Each call returns a fresh
 * instance, so the state kept by Min, Max or Average is never shared between callers.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property.Calculation
{
    public static class CalculationFactory
    {
        public static CalculationBase CreateCalculation(CalculationDefinition def)
        {
            switch (def.Id)
            {
                case NoOp.Id: return new NoOp();
                case Min.Id: return new Min();
                case Max.Id: return new Max();
                case Subtraction.Id: return new Subtraction();
                case PercentageChange.Id: return new PercentageChange();
                case TotalReturn.Id: return new TotalReturn();
                case Average.Id:return new Average();
                // Any Id not listed falls back to NoOp, so unknown definitions pass data through
                // unchanged.
                default: return new NoOp();
            }
        }
    }
}
