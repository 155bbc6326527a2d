namespace RMSContribution.Contribution
{
	/// <summary>
	/// One file of a contribution as the contribution service lists it (listFiles.rms): its name,
	/// its type (DESCRIPTION_RTF, DESCRIPTION_HTML, ATTACHMENT), its size in bytes and the MD5 of its
	/// content.
	/// </summary>
	public class ContributionFile
	{
		public string name;
		public string type;
		public long size;
		public string hash;
	}
}
