using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.RegularExpressions;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using SDMUtilities.Models;
using SDMUtilities.Properties;
using EvtaTra.Utilities;
using EvtaTra.Utilities.ExtensionMethods;
using Logger = EvtaTra.Utilities.Logger;

namespace SDMUtilities.Utilities
{
	public static class DocumentHelper
	{
		private const string OnlinePdfUrlParameter = "&law=.pdf";
		public const string NoNumberInTextMessage = "Selected text does not contain any numbers. If you wish to export text, please uncheck \"Extract & export numeric data only\" in Export settings.";
		public const string CannotFindFileMessage = "Could not locate the specified document. Please make sure the file has not been moved or renamed and try again.";

		/// <summary>
		/// INTERNET_COOKIE_HTTPONLY flag, so HttpOnly cookies are returned too.
		/// </summary>
		private const int InternetCookieHttponly = 8192;
		private const int InternetMaximumCookieSize = 131072;

		[DllImport(@"wininet.dll", SetLastError = true)]
		public static extern bool InternetGetCookieEx(
			string url,
			string cookieName,
			StringBuilder cookieData,
			ref int size,
			int dwFlags,
			IntPtr lpReserved);

		static DocumentHelper()
		{
			// Adds TLS 1.2 to whatever protocols are already enabled instead of replacing them.
			ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
		}

		/// <summary>
		/// Determine mimetype for URL.
		/// </summary>
		/// <param name="url">URL to check.</param>
		/// <returns>Document type.</returns>
		public static DocumentType GetDocTypeFromUrl(string url)
		{
			var docType = DocumentType.Unknown;

			// Worked out from the original URL, before any base-URL rewriting below.
			var isBelreVoDocument = IsUrlPointingToBelreVoOnlineLocation(url);

			Uri uri;

			// With HEAD requests turned off online, BelreVo URLs are classified by the "&law=.pdf"
			// marker alone.
			if (!DebugSettings.DisableHeadRequestsForBelreVoUrls)
			{
				//Process BelreVo Document Urls
				uri = ConvertUrlToUri(ProcessFdsDocumentUrl(url));

				//Try to get mimetype using HTTP HEAD request
				if (DebugSettings.ShouldEnableUriDocumentTypeDebugging)
				{
					Logger.LogInfo("Trying to figure out the MIME for URI: " + uri);
				}
				docType = GetUriContentType(uri, isBelreVoDocument);

				//If we got a valid document type back, return it, otherwise continue
				if (docType != DocumentType.Unknown)
				{
					return docType;
				}
			}

			//If we are dealing with BelreVo location i.e. an FDSTP or HTTP URL which point to the BelreVo domain
			if (isBelreVoDocument)
			{
				//If the document is not an online pdf, then it must be an HTML document
				return (!url.ContainsIgnoringCase(OnlinePdfUrlParameter) ? DocumentType.Html : DocumentType.Pdf);
			}

			//Attempt to turn the URL into a URI
			uri = ConvertUrlToUri(url);

			//If we weren't able to make a uri from the url, or the URI is a file path, determine it based on the extension
			var useSimpleUriExtensionCheck = false;
			// Any other URL that does form a URI stays Unknown unless the HEAD request identified
			// it.
			if (uri == null)
			{
				if (DebugSettings.ShouldEnableUriDocumentTypeDebugging)
				{
					Logger.LogWarning("Using simple .PDF suffix check. This might not be accurate for determining if a URL is PDF doc.");
				}
				useSimpleUriExtensionCheck = true;
			}
			else if (uri.IsFile)
			{
				if (DebugSettings.ShouldEnableUriDocumentTypeDebugging)
				{
					Logger.LogInfo("Using simple .PDF suffix check for file Uri.");
				}
				useSimpleUriExtensionCheck = true;
			}

			if (useSimpleUriExtensionCheck)
			{
				// Every non-.pdf suffix is treated as HTML.
				return url.EndsWith(@".pdf", StringComparison.OrdinalIgnoreCase) ? DocumentType.Pdf : DocumentType.Html;
			}

			//for all the other urls we are still gonna use UnknownDocumentType
			return docType;
		}

		/// <summary>
		/// Runs the action once more after a proxy 407, this time with basic-auth credentials; any
		/// second failure propagates.
		/// </summary>
		public static void RunWithProxyHandling(Action action, IWebProxy proxy)
		{
			try
			{
				action.Invoke();
			}
			catch (WebException exception)
			{
				// handle proxy authorization
				Logger.LogDebug($"First try WebException: {exception.Message}");

				// Anything other than a 407, or a configured skip, is rethrown unchanged.
				if (!IsProxyException(exception) || DebugSettings.SkipProxyCredentials)
				{
					throw;
				}

				var credentialsObtained = SetBasicAuthCredentials(proxy);
				if (!credentialsObtained)
				{
					throw new Exception("Failed to obtain basic auth credentials. Original exception: " + exception.Message);
				}

				action.Invoke();
				Logger.LogDebug("Proxy handler: succeeded after setting basic auth");
			}
		}

		private static bool SetBasicAuthCredentials(IWebProxy proxy)
		{
			var userId = "";
			var password = "";
			if (Environment.Is64BitProcess)
			{
				CredentialsApi.GetHttpProxyCredentialsx64(ref userId, ref password);
			}
			else
			{
				CredentialsApi.GetHttpProxyCredentials(ref userId, ref password);
			}

			// Fails only when both user id and password are empty.
			if (string.IsNullOrEmpty(userId + password))
			{
				return false;
			}

			var cred = new NetworkCredential(userId, password);
			proxy.Credentials = cred;
			return true;
		}

		private static bool IsProxyException(WebException ex)
		{
			// Proxy authentication is detected from the 407 status code appearing in the exception
			// message text.
			return ex.Message.Contains(@"407");
		}

		private static bool IsFdsDocumentUri(Uri uri)
		{
			try
			{
				//if the url is in the form fdstp2://somenumber, it's a FDS document yay
				if (uri.Scheme.ContainsIgnoringCase("fdstp2"))
				{
					return true;
				}

				//if the url's hostname is belrevo.com and there's something after domain extension, it might be a belrevo document
				//but unfortunately we can't tell if it's a document from the uri until we actually request it.
				//also, sometimes the http url is mangled.
				return uri.Host.ContainsIgnoringCase("belrevo.com") && !String.IsNullOrEmpty(uri.Query);
			}
			catch (Exception)
			{
				return false;
			}
		}

		public static bool IsUrlPointingToBelreVoOnlineLocation(string url)
		{
			try
			{
				return IsFdsDocumentUri(new Uri(url));
			}
			catch (Exception)
			{
				return false;
			}
		}

		private static HttpWebRequest GetHeadRequest(Uri uri)
		{
			try
			{
				HttpWebRequest req;
				try
				{
					req = WebRequest.Create(uri) as HttpWebRequest;
				}
				catch (Exception ex)
				{
					Logger.LogDebug("Failed get web request from uri: " + uri, ex);
					return null;
				}

				if (req == null)
				{
					if (DebugSettings.ShouldEnableUriDocumentTypeDebugging)
					{
						Logger.LogWarning("The request is not a HttpWebReqeust: " + uri);
					}

					return null;
				}

				if (!DebugSettings.SkipHttpCredentials)
				{
					req.UseDefaultCredentials = true;
				}

				if (!DebugSettings.SkipProxyCredentials)
				{
					try
					{
						req.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials;
					}
					catch (Exception exception)
					{
						Logger.LogError("Error setting proxy credentials", exception);
					}
				}

				req.Method = "HEAD";
				// Cookies come from the WinINet cache so a HEAD request carries the same session
				// as the browser.
				req.CookieContainer = GetUriCookieContainer(uri);
				return req;
			}
			catch (Exception ex)
			{
				Logger.LogDebug("Failed to obtain web request", ex);
				return null;
			}
		}

		/// <summary>
		/// Try to get content type of the URI using HTTP HEAD request
		/// NOTE: Some servers may not support HEAD method at all or for some URLs,
		/// in which case this method will fail (but probably won't throw).
		/// </summary>
		/// <param name="uri">Uri to get content type for.</param>
		/// <returns>Document type.</returns>
		private static DocumentType GetUriContentType(Uri uri, bool isBelreVoDocument)
		{
			//try HTTP HEAD request first
			try
			{
				var request = GetHeadRequest(uri);

				if (request == null)
				{
					return DocumentType.Unknown;
				}

				WebResponse response;
				try
				{
					response = request.GetResponse();
				}
				catch (WebException exception)
				{
					// handle proxy authorization
					if (!IsProxyException(exception) || DebugSettings.SkipProxyCredentials)
					{
						throw;
					}

					//second possibility: there's no proxy credential
					request = GetHeadRequest(uri);
					var credentialsObtained = SetBasicAuthCredentials(request.Proxy);
					if (!credentialsObtained)
					{
						throw new Exception("Failed to obtain basic auth credentials. Original exception: " + exception.Message);
					}

					response = request.GetResponse();
				}

				// end of proxy handling
				using (response)
				{
					var mimeType = response.Headers[HttpResponseHeader.ContentType];
					if (string.IsNullOrWhiteSpace(mimeType))
					{
						Logger.LogWarning("Failed to identify the mime type for the uri.");
						return DocumentType.Unknown;
					}

					if (DebugSettings.ShouldEnableUriDocumentTypeDebugging)
					{
						Logger.LogDebug("MIME type for Uri: " + mimeType);
					}

					//If the document is a PDF document, return that type
					if (mimeType.IndexOf(@"pdf", StringComparison.OrdinalIgnoreCase) >= 0)
					{
						return DocumentType.Pdf;
					}

					//If the document is an html type document return that type
					if ((mimeType.IndexOf(@"text", StringComparison.OrdinalIgnoreCase) >= 0) ||
						(mimeType.IndexOf(@"html", StringComparison.OrdinalIgnoreCase) >= 0) ||
						(mimeType.IndexOf(@"xml", StringComparison.OrdinalIgnoreCase) >= 0))
					{
						return DocumentType.Html;
					}

					return DocumentType.Unknown;
				}
			}
			catch (Exception ex)
			{
				// Failures for BelreVo URLs are logged as errors; for other URLs only at debug
				// level, since many servers reject HEAD.
				LogErrorOrDebug("Failed to get content type from Uri", ex, isBelreVoDocument);
				return DocumentType.Unknown;
			}
		}

		private static void LogErrorOrDebug(string errorText, Exception ex, bool logError)
		{
			if (logError)
			{
				Logger.LogError(errorText, ex);
				return;
			}

			Logger.LogDebug(errorText, ex);
		}

		public static Uri ConvertUrlToUri(string url)
		{
			try
			{
				Uri uri;
				//Use system to make a URI from the URL
				bool UrlMaker(string urlStart)
				{
					return Uri.TryCreate(urlStart + url, UriKind.Absolute, out uri);
				}
				if (!Uri.TryCreate(url, UriKind.Absolute, out uri))
				{
					var startsWithWww = url.StartsWith("www.");
					if (startsWithWww)
					{
						//if the url itself is like www.google.com, then Uri.TryCreate will returns false
						//so we try adding a "https://" in front
						//there are cases that www urls are only http, but it's such rare cases
						//as most website are all https
						if (!UrlMaker("https://"))
						{
							return null;
						}
					}
					else
					{
						//treated as a search query, return the google search directly
						if (!UrlMaker("https://www.google.com/search?q="))
						{
							return null;
						}
					}
				}
				return uri;
			}
			catch (Exception ex)
			{
				Logger.LogWarning("Failed to convert url to uri", ex);
				return null;
			}
		}

		public static bool AreUrlTheSame(string url1, string url2)
		{
			try
			{
				if (url1 == null || url2 == null)
				{
					return false;
				}

				foreach (var removingString in new[] { "http://", "https://", "www." })
				{
					if (url1.StartsWith(removingString))
					{
						url1 = url1.Remove(0, removingString.Length);
					}

					if (url2.StartsWith(removingString))
					{
						url2 = url2.Remove(0, removingString.Length);
					}
				}

				url1 = url1.TrimEnd('/');
				url2 = url2.TrimEnd('/');

				//if the urls are not equal from the string comparing,
				//we then need to compare them from the Uri level.
				//there might be differences from the way they are constructed,
				//such as www.google.com vs www.google.com/.
				if (url1.Equals(url2, StringComparison.OrdinalIgnoreCase))
				{
					return true;
				}

				// Reached only when the string comparison fails; a relative string throws here and
				// yields false.
				var firstUri = new Uri(url1);
				var secondUri = new Uri(url2);

				//the Uri.Equals() doesn't always seem to work, just do string compare
				return firstUri.ToString().Equals(secondUri.ToString(), StringComparison.OrdinalIgnoreCase);
			}
			catch (Exception)
			{
				return false;
			}
		}

		/// <summary>
		/// The default .NET cookie container doesn't correctly retrieve cookies with Microsoft IIS servers.  Using the
		/// InternetGetCookieEx API is the only way to reliably obtain cookies from them.
		/// </summary>
		/// <param name="uri"></param>
		/// <returns></returns>
		public static CookieContainer GetUriCookieContainer(Uri uri)
		{
			var ccLocal = new CookieContainer();
			var datasize = InternetMaximumCookieSize;
			var cookieData = new StringBuilder(datasize);

			// The first call uses a 128 KB buffer; on failure the returned datasize says how big
			// the buffer must be.
			if (!InternetGetCookieEx(uri.ToString(), null, cookieData, ref datasize, InternetCookieHttponly, IntPtr.Zero))
			{
				if (datasize < 0)
				{
					return null;
				}

				// Allocate stringbuilder large enough to hold the cookie
				cookieData = new StringBuilder(datasize);
				if (!InternetGetCookieEx(uri.ToString(), null, cookieData, ref datasize, InternetCookieHttponly, IntPtr.Zero))
				{
					return ccLocal;
				}
			}

			if (cookieData.Length > 0)
			{
				// WinINet separates cookies with ';' while SetCookies expects ',', so the
				// separators are swapped.
				ccLocal.SetCookies(uri, (cookieData.ToString()).Replace(';', ','));
			}

			return ccLocal;
		}

		public static string ExtractFirstPossibleDocLocation(IEnumerable<string> locations)
		{
			foreach (var unknownLocation in locations) //list of strings, which can be links or file pathes
			{
				try
				{
					var uri = new Uri(unknownLocation);
					// For file URIs the local path is returned only if the file exists; web links
					// are returned without checking.
					if (uri.IsFile && File.Exists(uri.LocalPath))
					{
						return uri.LocalPath;
					}

					if (!uri.IsFile || File.Exists(unknownLocation))
					{
						return unknownLocation;
					}
				}
				catch (UriFormatException) { }
			}

			return null;
		}

		public static string GetParameterValue(this Uri uri, string parameterKey)
		{
			string value = null;
			foreach (var queryParam in uri.Query.Split('&'))
			{
				// Only "?" is stripped; values are not URL-decoded and the match is
				// case-sensitive.
				var pair = queryParam.Replace(@"?", "").Split('=');
				if (pair[0] == parameterKey)
				{
					// A key with no "=" leaves a one-element array, so this throws
					// IndexOutOfRangeException.
					value = pair[1];
					break;
				}
			}

			return value;
		}

		public static bool LaunchSyvarelLink(this string link)
		{
			try
			{
				if (string.IsNullOrEmpty(link) || !IsSyvarelLink(link))
				{
					Logger.LogWarning("Invalid SYVAREL link: " + link);
					return false;
				}

				Logger.LogInfo("Using process start to navigate: " + link);
				Process.Start(link);
			}
			catch (Exception ex)
			{
				Logger.LogError("Failed to handle SYVAREL link", ex);
				return false;
			}

			return true;
		}

		public static bool IsSyvarelLink(this string link) => link.StartsWith(@"syvarel:", StringComparison.OrdinalIgnoreCase);

		/// <summary>
		/// When a FDSTP2 url is converted to a URL it normally appears in this format:
		/// http://someUrl.com/download/12345678/fds.pdf?SomeTokens
		/// only the https://someUrl.com part varies and needs to be stored as a user configuration setting.
		/// </summary>
		/// <param name="fullUrl"></param>
		/// <param name="relativeUrl"></param>
		/// <returns>true if the segment 'download/999999999' was found; otherwise false</returns>
		private static bool TryGetRelativeFdsDocumentUrl(string fullUrl, out string relativeUrl)
		{
			try
			{
				var uri = new Uri(fullUrl);
				if (IsFdsDocumentUri(uri))
				{
					var urlWithoutPath = uri.GetLeftPart(UriPartial.Path);
					// Cuts the whole path, e.g. for "http://someUrl.com/download/12345678/fds.pdf?x"
					// it keeps only "http://someUrl.com".
					var pathRoot = urlWithoutPath.Remove(urlWithoutPath.Length - uri.AbsolutePath.Length);
					// Strips the scheme and host part, leaving the path plus query as the relative
					// part.
					relativeUrl = fullUrl.Remove(0, pathRoot.Length);
					if (!string.IsNullOrEmpty(relativeUrl))
					{
						return true;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogDebug($"Unable to parse URL {fullUrl}", ex);
			}

			relativeUrl = fullUrl;
			return false;
		}

		public static string ProcessFdsDocumentUrl(string url)
		{
			try
			{
				//if the url is a FDS document url, the exact location
				//of the document is determined by the base url inside the config
				//which can be different per environment.
				if (TryGetRelativeFdsDocumentUrl(url, out var relativeUrl))
				{
					// The online override takes precedence over the base URL supplied by the
					// service broker.
					if (!string.IsNullOrEmpty(DebugSettings.NewsUrlBaseOverride))
					{
						return DebugSettings.NewsUrlBaseOverride + relativeUrl;
					}

					var fdsBaseUrl = ((IServiceBroker)new ServiceBrokerClass()).Url("NewsEmails");
					if (!string.IsNullOrEmpty(fdsBaseUrl))
					{
						return fdsBaseUrl + relativeUrl;
					}
				}
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
			}

			// The URL comes back unchanged when it isn't an FDS document or no base URL is
			// available.
			return url;
		}

		/// <summary>
		/// Some FDS document URLs (probably online XBRL documents) are authenticated following the hmac algorithm,
		/// these Urls contain special authentication tokens called signatures as query parameters.
		/// Because in some environments (they way we use secFilings XBRL reader) we cannot
		/// stop people from seeing the special Url and simply stripping them to prevent usage
		/// seems to drastically hinder functionality.
		/// This method simply masks/replaces the whole Url to a placeholder string and is active by default.
		/// </summary>
		/// <param name="url">document Url</param>
		/// <returns></returns>
		public static string MaskFdsDocumentUrlIfNecessary(string url)
		{
			try
			{
				// Masking is on by default and is turned off only by the
				// ShouldDisplayBelreVoDocumentUrl registry flag.
				if (IsUrlPointingToBelreVoOnlineLocation(url) && !DebugSettings.ShouldDisplayBelreVoDocumentUrl)
				{
					return Resource.BelreVoDocumentUrlMask;
				}

				return url;
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
				return url;
			}
		}

		[DebuggerStepThrough]
		public static bool IsLocalFilePath(string path)
		{
			try
			{
				var uri = new Uri(path);
				return uri.IsFile;
			}
			catch (Exception)
			{
				return false;
			}
		}

		public static void GetWebsiteTitleAsync(string url, Action<string> callback)
		{
			try
			{
				if (callback == null)
				{
					Logger.LogError(@"Null callback passed to GetWebsiteTitleAsync");
					return;
				}
				// The callback runs on a thread-pool thread, not the UI thread; callers must
				// marshal UI updates themselves.
				AppEnvironment.ExecuteAsync(() => GetWebsiteTitle(ConvertUrlToUri(url), callback));
			}
			catch (Exception ex)
			{
				Logger.LogError(ex);
				try
				{
					callback.Invoke(@"");
				}
				catch { }
			}
		}

		private static void GetWebsiteTitle(Uri url, Action<string> callback)
		{
			string html;
			WebClient client;
			try
			{
				client = GetProxyCapableWebClient();
				client.Headers.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)");
				html = null;

				RunWithProxyHandling(() => html = client.DownloadString(url), client.Proxy);

				// Takes the first <title> element, non-greedy and case-insensitive; a page without
				// one yields an empty string.
				string title = Regex.Match(html, @"\<title\b[^>]*\>\s*(?<Title>[\s\S]*?)\</title\>", RegexOptions.IgnoreCase).Groups["Title"].Value;
				callback.Invoke(title);
			}
			catch (Exception ex)
			{
				Logger.LogWarning("Failed to obtain title", ex);
				try
				{
					// The callback is always called, with an empty title on failure, so callers
					// don't wait forever.
					callback.Invoke(@"");
				}
				catch { }
			}
		}

		public static WebClient GetProxyCapableWebClient()
		{
			var result = new WebClient();
			// Skipping HTTP credentials also skips proxy configuration, leaving the client's
			// default proxy.
			if (DebugSettings.SkipHttpCredentials)
			{
				return result;
			}

			result.UseDefaultCredentials = true;

			if (DebugSettings.SkipProxyCredentials)
			{
				return result;
			}

			try
			{
				var proxy = WebRequest.DefaultWebProxy;
				proxy.Credentials = CredentialCache.DefaultCredentials;
				result.Proxy = proxy;
			}
			catch (Exception exception)
			{
				Logger.LogError("Error setting proxy credentials", exception);
			}
			return result;
		}
	}
}
