using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Used to allow application changes to be tracked via the serialization mode flag.
	/// </summary>
	internal sealed class ExitSerializationModeDrawStyleStateAction : IDrawStyleStateAction
	{
        /// <summary>
        /// Returns a string that indicates what this instance does.
        /// </summary>
        /// <returns>A string that indicates what this instance does.</returns>
        public override string ToString()
        {
            string retVal = "Exit Serialization Draw Style State Action";
            Contract.Ensures(retVal != null);
            return retVal;
        }

		#region IDrawStyleStateAction Members

		/// <summary>
		/// Enters the action.
		/// </summary>
		/// <param name="manager">The drawstyle manager instance.</param>
		public void EnterDrawStyleState(IDrawStyleManager manager)
		{
            Contract.Requires(manager != null);
			// Clearing the flag lets relative mode go back to its own selection.
			manager.SerializationMode = false;
		}		
		#endregion
	}
}
