/*
 * Defines a callback type that receives a name and an integer percentage.
 */
namespace RMSContribution.Contribution
{
	public delegate void FileTransferDelegate(string name, int percentage);
}
