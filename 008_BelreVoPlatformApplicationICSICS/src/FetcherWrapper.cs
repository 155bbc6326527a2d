/*
 * Shares one object that implements three wrapper interfaces through three static properties.
 * SetInstance stores the same object in all three fields. Each getter checks its own field and, if
 * it is null, installs FetchWrapper.CreateDefault(), which fills the other two fields as well.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
	public static class FetcherWrapper
	{
		private static IFetchWrapper _instance;
		private static IRunAppWrapper _runAppInstance;
		private static IThirdPipeWrapper _thirdPipeWrapper;
		/// <summary>
		/// The generic constraint makes the caller pass one object that implements all three
		/// interfaces. A call made before any getter is read replaces the default.
		/// </summary>
		public static void SetInstance<T>(T newInstance) where T : IFetchWrapper, IRunAppWrapper, IThirdPipeWrapper
		{
			_instance = newInstance;
			_runAppInstance = newInstance;
			_thirdPipeWrapper = newInstance;
		}

		public static IFetchWrapper Instance
		{
			get
			{
				if (_instance == null)
				{
					SetInstance(FetchWrapper.CreateDefault());
				}
				return _instance;
			}
		}

		public static IRunAppWrapper RunAppWrapper
		{
			get
			{
				if (_runAppInstance == null)
				{
					SetInstance(FetchWrapper.CreateDefault());
				}
				return _runAppInstance;
			}
		}

		public static IThirdPipeWrapper ThirdPipeWrapper
		{
			get
			{
				if (_thirdPipeWrapper == null)
				{
					SetInstance(FetchWrapper.CreateDefault());
				}
				return _thirdPipeWrapper;
			}
		}
	}
}
