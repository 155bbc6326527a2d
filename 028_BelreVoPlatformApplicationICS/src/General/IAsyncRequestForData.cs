using System.ComponentModel.Composition.Hosting;

namespace BelreVo.Platform.Application.ICS.General
{
	/// <summary>
	/// Interface for asynchronously published information.
	/// </summary>
	public interface IAsyncRequestForData : INotifyPropertyChangedWithData
	{
		/// <summary>
		/// Requests a copy of the data to be sent.
		/// </summary>
		/// <param name="dataName">
		/// The copy of the data requested.
		/// </param>
		void RequestForCopyOfData(string dataName);
	}
}
