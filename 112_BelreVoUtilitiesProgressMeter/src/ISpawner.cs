/*
 * Contract for a progress window controller: value setters, warnings, cancel polling, Show and
 * Close.
 */
namespace BelreVo.Utilities.ProgressMeter
{
	public interface ISpawner
	{
		void Title(string title);
		void Status(string status);
		void Progress(double progress);
		void Indeterminate(bool indeterminate);

		void AddWarning(string warning);

		bool Canceled();

		void Show();
		void Close();
	}
}
