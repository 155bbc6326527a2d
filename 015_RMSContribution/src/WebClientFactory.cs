/*
 * Hands out WebClients whose proxy credentials come from the BelreVo API's http_proxy_info XML,
 * read once by the single shared factory and reused for later clients. If reading fails, or either
 * value is empty, the proxy uses the system default credentials.
 */
using System;
using System.Net;
using System.Xml.Linq;
using BelreVo.Interop.BelreVo_API;

namespace RMSContribution
{
	class WebClientFactory
	{
		/// <summary>
		/// Set after the first attempt whether it worked or not, so a failed lookup is not retried.
		/// </summary>
		private bool credentialsInitialised = false;
		private string fendemexHttpProxyUsername;
		private string fendemexHttpProxyPassword;

		private static WebClientFactory instance = new WebClientFactory();

		private WebClientFactory() { }

		public static WebClientFactory GetInstance()
		{
			return instance;
		}

		public WebClient Create()
		{
			try
			{
				WebClient wc = new WebClient();
				wc.Proxy.Credentials = GetCredentials();
				return wc;
			}
			catch (Exception e)
			{
				Logger.Error("Error creating web client, returning default.", e);
				// Any failure while setting proxy credentials yields a plain WebClient rather than
				// an exception.
				return new WebClient();
			};
		}

		private ICredentials GetCredentials()
		{
			if (!credentialsInitialised)
			{
				try
				{
					BelreVo_APIClass belreVo_API = new BelreVo_APIClass();
					belreVo_API.Internal("RMS");

					System.Xml.Linq.XElement proxyInfo = System.Xml.Linq.XElement.Parse(belreVo_API.PeekFENDEMEX("<http_proxy_info/>") as string);

					fendemexHttpProxyUsername = (proxyInfo).Element("HttpUsername").Value;
					fendemexHttpProxyPassword = (proxyInfo).Element("HttpPassword").Value;
				}
				catch (Exception e)
				{
					Logger.Error("Could not get configured proxy credentials.", e);
				};

				credentialsInitialised = true;
			}

			// Short circuit on username or password empty to use default credentials.
			if (!String.IsNullOrEmpty(fendemexHttpProxyUsername) && !String.IsNullOrEmpty(fendemexHttpProxyPassword))
			{
				return new NetworkCredential(fendemexHttpProxyUsername, fendemexHttpProxyPassword);
			}
			else
				return CredentialCache.DefaultCredentials;
		}
	}
}
