using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.ChartTypes;
using BelreVo.Interop.WelleDor;



namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// This class encapsulates the draw style rules relative to mode
	/// </summary>
	public sealed class RelativeDataModeStrategy : IDataModeStrategy // Understands Relative Mode State
	{
		/// <summary>
		/// The singleton instance.
		/// </summary>
		private static readonly RelativeDataModeStrategy InternalInstance = new RelativeDataModeStrategy();

		/// <summary>
		/// Gets the relative data mode strategy singleton instance.
		/// </summary>
		public static RelativeDataModeStrategy Instance { get { return InternalInstance; } }	// Singleton pattern instance


        /// <summary>
        /// Returns a string overwrite for this type that indicate that this instance represents.
        /// </summary>
        /// <returns>A string overwrite for this type that indicate that this instance represents.</returns>
        public override string ToString()
        {
            string retVal = "Relative Data Mode Strategy";
            Contract.Ensures(retVal != null);
            return retVal;
        }

         #region IDataModeStrategy Methods
                
		/// <summary>
		/// Gets the appropriate draw style for the input drawstyle manager given it's current state.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance to getting the draw style for.</param>
		/// <returns>The draw style.</returns>
		public IcsDrawStyle GetDrawStyle(IDrawStyleManager manager)
		{
			// Change or Deserialize
			if (manager.SerializationMode)
			{
				// While the serialization flag is set the absolute selection wins even in relative
				// mode, so a restored absolute style is not replaced until the flag is cleared.
				return manager.SelectedAbsoluteDrawStyle;
			}

			// 1D and Multi-Dimensional... or any data mode strategies that work with all  
			if (manager.SelectedRelativeDrawStyle.DrawStyleCategory.YDimensions == 1)
			{
				// A style with one Y dimension can be drawn by every relative calculation method,
				// so it is used as selected.
				return manager.SelectedRelativeDrawStyle;
			}

			// Multi-Dim only
			if (IsCalculationMethodMultidimensional(manager.DataModeWrapper.RelativeValueType) &&
				(!manager.FailBackToSingleDimension))
			{
				// A multi-dimensional style is kept only for divide-by or subtract-by benchmark
				// and only while no failed fetch has been recorded.
				return manager.SelectedRelativeDrawStyle;
			}

			// Not supported, but we have to supply something so use line instead.
			return IcsDrawStyleHelpers.CreateDrawStyle(DrawStyle.FC_DRAW_LINE);
		}
		
		/// <summary>
		/// A null calculation method compares unequal to both values, so it counts as not
		/// multidimensional.
		/// </summary>
		private static bool IsCalculationMethodMultidimensional(RelativeValueType? calculationMethod)
		{
			return calculationMethod == RelativeValueType.DivideByBenchmark ||
					calculationMethod == RelativeValueType.SubtractbyBenchmark;
		}
		#endregion

	}
}
