/*
 * Binds one string value, read from a cartridge reference property, onto a typed application
 * parameter. Each private method is tagged with ParameterBinder and the parameter type it serves.
 * Each method casts the incoming ApplicationParameter to that type, turns the string into the
 * parameter's value, assigns it and then calls ApplyAsync. A null or empty string selects a
 * default or empty value instead of a converted one. The methods share no state, so they can run
 * in any order.
 */
using System;
using log4net;

using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Parameters;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Benchmarks;


namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// A class with methods that bind the value from a cartridge reference property to a parameter.
    /// </summary>
    internal class ParameterBinders
    {   
        [ParameterBinder(typeof(PrimaryIdentifierParameter))]
        private void BindPrimaryIdentifier(ApplicationParameter param, string value)
        {
            // The cast throws InvalidCastException if the binder is handed a parameter of another
            // type.
            var identifierParameter = (PrimaryIdentifierParameter)param;
            // An empty value clears the identifiers, and any other value becomes a collection with
            // exactly one identifier, e.g. "X" gives a single entry "X".
            identifierParameter.Identifiers = string.IsNullOrEmpty(value) ? IdentifierCollection.Empty : IdentifierCollection.Single(value);
            // ApplyAsync comes after the assignment so the new identifiers are in place when it
            // runs.
            identifierParameter.ApplyAsync();
        }

        [ParameterBinder(typeof(ComparisonIdentifierParameter))]
        private void BindComparisonIdentifier(ApplicationParameter param, string value)
        {
            var identifierParameter = (ComparisonIdentifierParameter)param;
            BenchmarkIdentifierCollection identifierCollection = BenchmarkIdentifierCollection.Empty;
            if (!string.IsNullOrEmpty(value))
            {
                // The text is wrapped as a static benchmark identifier and set through WithActive
                // on the empty collection. An empty value leaves the collection empty.
                identifierCollection = identifierCollection.WithActive(BenchmarkIdentifier.Static(value));
            }
            identifierParameter.Identifiers = identifierCollection;
            //If we ever can have more than one Benchmark this should be refactored to some kind of decision tree for mixing or not mixing Actives/Dimensions/Statics.
            identifierParameter.RemovalMode = TickersChangedRemovalType.TickerDeletion;
            // ApplyAsync is called last so both Identifiers and RemovalMode are set before it
            // runs.
            identifierParameter.ApplyAsync();
        }

		[ParameterBinder(typeof(SpreadIdentifierParameter))]
		private void BindSpreadIdentifier(ApplicationParameter param, string value)
		{
			var identifierParameter = (SpreadIdentifierParameter)param;
			BenchmarkIdentifierCollection identifierCollection = BenchmarkIdentifierCollection.Empty;
			if (!string.IsNullOrEmpty(value))
			{
				identifierCollection = identifierCollection.WithActive(BenchmarkIdentifier.Static(value));
			}
			identifierParameter.Identifiers = identifierCollection;
			//If we ever can have more than one Benchmark this should be refactored to some kind of decision tree for mixing or not mixing Actives/Dimensions/Statics.
			identifierParameter.RemovalMode = TickersChangedRemovalType.TickerDeletion;
			// Same steps as the comparison binder: the identifiers and TickerDeletion removal mode
			// are both assigned before applying.
			identifierParameter.ApplyAsync();
		}

        [ParameterBinder(typeof(ChartStartDateParameter))]
        private void BindChartStartDate(ApplicationParameter param, string value)
        {
            var dateParameter = (ChartStartDateParameter)param;
            // An empty value resets the start to ContextRelativeDate.Default. Any other string is
            // handed to the ContextRelativeDate constructor.
            dateParameter.StartDate = string.IsNullOrEmpty(value) ? ContextRelativeDate.Default : new ContextRelativeDate(value);
            dateParameter.ApplyAsync();
        }

        [ParameterBinder(typeof(ChartEndDateParameter))]
        private void BindChartEndDate(ApplicationParameter param, string value)
        {
            var dateParameter = (ChartEndDateParameter)param;
            dateParameter.EndDate = string.IsNullOrEmpty(value) ? ContextRelativeDate.Default : new ContextRelativeDate(value);
            dateParameter.ApplyAsync();
        }

        [ParameterBinder(typeof(ChartFrequencyParameter))]
        private void BindChartFrequency(ApplicationParameter param, string value)
        {
            var dateParameter = (ChartFrequencyParameter)param;
            // An empty value selects Automatic. Otherwise GetOrCreate returns the frequency
            // setting for that text.
            dateParameter.Frequency = string.IsNullOrEmpty(value) ? FrequencySetting.Automatic : FrequencySetting.GetOrCreate(value);
            dateParameter.ApplyAsync();
        }

        [ParameterBinder(typeof(ChartCurrencyParameter))]
        private void BindChartCurrency(ApplicationParameter param, string value)
        {
            var dateParameter = (ChartCurrencyParameter)param;
            // Currency is stored as the raw string. An empty value falls back to the currency of
            // CurrencyInfo.Default.
            dateParameter.Currency = string.IsNullOrEmpty(value) ? CurrencyInfo.Default.Currency : value;
            dateParameter.ApplyAsync();
        }
		
		[ParameterBinder(typeof(RelativeIdentifierParameter))]
		private void BindRelativeIdentifier(ApplicationParameter param, string value)
		{
			var identifierParameter = (RelativeIdentifierParameter)param;
			BenchmarkIdentifierCollection identifierCollection = BenchmarkIdentifierCollection.Empty;
			if (!string.IsNullOrEmpty(value))
			{
				// Same static-identifier wrapping as the comparison binder, but no removal mode is
				// assigned for this parameter type.
				identifierCollection = identifierCollection.WithActive(BenchmarkIdentifier.Static(value));
			}
			identifierParameter.Identifiers = identifierCollection;

			identifierParameter.ApplyAsync();
		}

		//Special case, since we only have one period toolbar parameter we don't need a strongly typed version
		[ParameterBinder(typeof(PeriodToolbarParameter))]
		private void PeriodToolbarParameter(ApplicationParameter param, string value)
		{
			var dateParameter = (PeriodToolbarParameter)param;
			// Start and end are both built from the same single value, so they always match. An
			// empty value sets both to Default.
			dateParameter.StartDate = string.IsNullOrEmpty(value) ? ContextRelativeDate.Default : new ContextRelativeDate(value);
			dateParameter.EndDate = string.IsNullOrEmpty(value) ? ContextRelativeDate.Default : new ContextRelativeDate(value);
			dateParameter.ApplyAsync();
		}
    }
}
