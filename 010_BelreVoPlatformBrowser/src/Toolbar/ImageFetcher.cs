using BelreVo.Interop.DataService;
using BelreVo.Platform.DataServices;
using BelreVo.Utilities.Atlas;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Media.Imaging;

namespace BelreVo.Platform.Browser.Toolbar
{
	/// <summary>
	/// base class functionality for fetching an image
	/// </summary>
	public abstract class ImageFetcher
	{
		protected abstract Task<Byte[]> GetImageTask();

		/// <summary>
		///  Retrieves an image asynchronously. This must be called from the UI thread 
		/// (or another thread with a SynchronizationContext), so that TaskScheduler.FromCurrentSynchronizationContext() is valid
		/// </summary>
		/// <returns> Retrieving an image asynchronously</returns>
		public Task<BitmapSource> GetImageAsync()
		{
			// The continuation runs on the captured UI context because BitmapSource creation and
			// later use belong to that thread.
			return GetImageTask().ContinueWith(imageTask =>
			{
				// A faulted fetch is rethrown wrapped, so callers see an ImageFetcherException
				// carrying the original AggregateException.
				if (imageTask.Exception == null)
				{
					var byteArrayToBitmapSourceConverter = new ByteArrayToBitmapSourceConverter(imageTask.Result, new DPIChecker());
					return byteArrayToBitmapSourceConverter.ConvertToBitmapSource();
				}
				else
				{
					throw new ImageFetcherException("In ImageFetcher.GetImageAsync(), GetImageTask() has encountered exception.", imageTask.Exception);
				}
			}, TaskScheduler.FromCurrentSynchronizationContext());
		}
	}

	/// <summary>
	/// base class functionality for data service fetching an image 
	/// </summary>
	public class DataServiceImageFetcher : ImageFetcher
	{
		private readonly IServiceFetcher fetcher;

		public DataServiceImageFetcher(IServiceFetcher fetcher)
		{
			this.fetcher = fetcher;
		}

		public override string ToString()
		{
			return $"DataService ImageFetcher fetching {fetcher.GetSourceName()}";
		}

		protected override Task<byte[]> GetImageTask()
		{
			// The inner exception here is the AggregateException from Fetch, so a caught error
			// nests two wrappers deep.
			return fetcher.Fetch().ContinueWith(imageTask =>
			{
				if (imageTask.Exception != null)
				{
					throw new ImageFetcherException("In DataServiceImageFetcher.GetImageTask(), IServiceFetcher.Fetch() has encountered exception", imageTask.Exception);
				}
				return imageTask.Result;
			});
		}
	}

	/// <summary>
	/// Describes an exception in the process of fetching an image.
	/// </summary>
	public class ImageFetcherException : Exception
	{

		public ImageFetcherException(string message) : base(message)
		{
		}

		public ImageFetcherException(string message, Exception innerException) : base(message, innerException)
		{
		}
	}

	/// <summary>
	/// Image fetcher factory
	/// </summary>
	public static class ImageFetcherFactory
	{
		private static readonly string serviceName = "WorkstationFiles";

		/// <summary>
		/// temporary string for adding a local image
		/// </summary>
		/// <remarks>
		/// This string is for converting from a binary image that has been stored in a file to a PNG. 
		/// This isn't needed since we now have the ES interface to retrieve it.
		/// </remarks>
		private static readonly string base64UserButtonHoverImageSource = "iVBORw0KGgoAAAANSUhEUgAAABgAAAAUCAYAAACXtf2DAAAAAXNSR0IArs4c6QAAAARnQU1BAACxjwv8YQUAAAAJcEhZcwAACxEAAAsRAX9kX5EAAAFlSURBVEhLtZU7SwNBFIWnsrGyshLEykaRBVt/gf8jjY2NjQiKYGMTEGwEEYlI0EK00S42goWgNjYRjEJESLMqi7tuvObMMg/GedjMwGFm7rnnfmF3ISxJEoophuFDx2kUYTYHDDc/okgCRg4/yae584zS4oewsOMeysCXgNGDjHy6euvz4c3Hku+4hzLwJWBs/4t8uniuAEftCoB7KANfAib2CnJp/vSb3nM+Vy7cUffl4EnA5G5JNs02yj/DBQUQ+K4s6hIwvdMnm1YuqxfrWvBdWdQlYGorJ5u2r6tn7lrwXVnUJYDVbsim1bOuFwDflUVdARbuiVl0cpd6AfBtOVFTgMUHYobG19ve4cJEn5kVdwVYGjRpmqm/0G3X+DYdOPShX8+LswIsd4hp+tdPN5r0vDgrwNorMU2tp5xM6fNsvp4XZwXY6BELqNUpOAN7qFf4CrA5+BoiSAHqGbEIkoCYf5m/zfwJrTSLCbgAAAAASUVORK5CYII=";

		/// <summary>
		/// For fetching a local user button hover image.
		/// </summary>
		/// <remarks>
		/// This becomes true when the registry setting Browser\\Toolbar\\FetchLocalImageforUserButton has been set to 1.
		/// </remarks>
		private static readonly bool fetchingLocalImageForUserButton =
												RegistryHelper.GetRegistryBoolSetting("Browser\\Toolbar",
												"FetchLocalImageforUserButton", false);


		/// <see cref="BelreVo.Platform.Browser.Toolbar.ImageFetcherFactory.Create(string)" />
		public static ImageFetcher Create(string imageSourceName)
		{
			// Read once from the registry when the class initialises; when set, every name
			// resolves to the same embedded image and imageSourceName is ignored.
			if (fetchingLocalImageForUserButton)
			{
				return new LocalImageFetcher(base64UserButtonHoverImageSource);
			}
			else
			{
				// Images are looked up by name under the WorkstationFiles data service.
				return new DataServiceImageFetcher(new DataServiceFetcher(serviceName, imageSourceName));
			}
		}
	}

	/// <summary>
	/// Fetcher for an image that exists locally. 
	/// </summary>
	public class LocalImageFetcher : ImageFetcher
	{
		private readonly string localBase64ImageString;
		public LocalImageFetcher(string localBase64ImageString)
		{
			this.localBase64ImageString = localBase64ImageString;
		}

		public override string ToString()
		{
			// The whole base64 payload is placed in the string, so log lines using it can be long.
			return $"Local ImageFetcher fetching {localBase64ImageString}";
		}

		protected override Task<byte[]> GetImageTask()
		{
			// Decoding runs on the default task scheduler, off the calling thread; conversion
			// errors surface as a faulted task, not a thrown call.
			var convertImageTask = new Task<byte[]>(() => GetBinaryDataFromBase64String());
			convertImageTask.Start();
			return convertImageTask;
		}

		private byte[] GetBinaryDataFromBase64String()
		{
			try
			{
				return Convert.FromBase64String(localBase64ImageString);
			} catch (ArgumentNullException e)
			{
				// Both decode failures are rethrown as ImageFetcherException so callers handle a
				// single exception type.
				throw new ImageFetcherException("localBase64ImageString should not be null", e);
			} catch (FormatException e)
			{
				throw new ImageFetcherException("localBase64ImageString format error", e);
			}
		}
	}
}
