using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	/// Used to allow application changes to be tracked via the serialization mode flag.
	/// </summary>
	internal sealed class EnterSerializationModeDrawStyleStateAction : IDrawStyleStateAction
	{
        /// <summary>
        /// Returns a string that indicates what this instance does.
        /// </summary>
        /// <returns>A string that indicates what this instance does.</returns>
        public override string ToString()
        {
            string retVal = "Enter Serialization Mode Draw Style State Action";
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
			// Sets the flag that makes the relative strategy return the absolute selection until
			// the exit action runs.
			manager.SerializationMode = true;
		}

		#endregion

	}
}
