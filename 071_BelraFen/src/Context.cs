namespace BelraFen
{
	/// <summary>
	/// Pairs the loaded settings with the credentials taken from them when the context is built.
	/// </summary>
	public class Context
	{
		private CombinedSettingList _settings;
		private CredentialDetails _credentials;
		
		public CombinedSettingList Settings
		{
			get { return _settings; }
			private set
			{
				_settings = value;
			}
		}

		public CredentialDetails Credentials
		{
			get { return _credentials; }
			private set { _credentials = value; }
		}

		/// <summary>
		/// This should be used only for operations that explicitly want to say "I don't know the context"
		/// </summary>
		internal Context()
		{ }

		public Context(CombinedSettingList settings)
		{
			Settings = settings;
			// Throws if settings is null; the credentials are captured once and not re-read
			// afterwards.
			Credentials = settings.Credentials;
		}
	}
}
