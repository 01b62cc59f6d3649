/*
 * Wraps one Cyraren cloud URL and downloads it with a bearer API key. Download does this
 * synchronously; BeginDownload and EndDownload do it through CyrarenWebResourceAsyncResult. The
 * static constructor sets the base URL that relative URIs resolve against and tries to add TLS 1.2
 * to the process-wide protocols. Either path can send a HEAD request first, so the consumer
 * factory can decide from the headers whether to fetch the body; a null consumer means skip, with
 * result -1. Errors that come with a JSON body are rethrown with the server's message by
 * ThrowForCyrarenError.
 */
using System;
using System.IO;
using System.Net;
using WelsaLio.Extensions;
using WelsaLio.Streams;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

#nullable enable
namespace WelsaLio.Adv.Cyraren
{
	public sealed class CyrarenWebResource
	{
		private const SecurityProtocolType Tls12SecurityProtocol = SecurityProtocolType.Tls12;
		private readonly Uri _url;

		static CyrarenWebResource()
		{
			CyrarenUrl = new Uri("http://cloud.example:45998/api/");
			try {
				// ServicePointManager.SecurityProtocol is global to the process; the OR keeps any
				// protocols already enabled.
				if((ServicePointManager.SecurityProtocol & SecurityProtocolType.Tls12) == 0)
				{
					ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
				}
			} catch (Exception) {
				// This exception means "Not supported on this platform", thus it is fine
			}
		}

		public CyrarenWebResource(Uri resourceUrl)
		{
			// A relative URI resolves against CyrarenUrl. Because that base path ends in a slash,
			// the relative path is appended to it rather than replacing its last segment.
			if(resourceUrl.IsAbsoluteUri)
				_url = resourceUrl;
			else _url = new Uri(CyrarenUrl, resourceUrl);
		}

		/// <summary>
		/// Returns quietly when the error body is not usable JSON, so the caller then rethrows the
		/// original exception. When the body has "message", a new WebException uses it as the text;
		/// otherwise, when it has "error", that value goes into the text. The original exception is
		/// kept as the inner one.
		/// </summary>
		private void ThrowForCyrarenError(Uri url, WebException ex)
		{
			var response = ex.Response;
			//Check for non-void content type json and non-zero content
			if (string.IsNullOrWhiteSpace(response.ContentType))
				return;

			// An unknown length reads as -1, so a JSON body without Content-Length is not read.
			if (response.ContentLength <= 0)
				return;

			if (!response.ContentType.StartsWith("application/json", StringComparison.OrdinalIgnoreCase))
				return;

			Exception? toThrow = null;
			try
			{
				using var stream = response.GetResponseStream();
				using var reader =
					new JsonTextReader(new StreamReader(stream, Strings.UTF8WithoutBOM));
				// JObject.Load throws when the body is not a JSON object; that exception is
				// swallowed below.
				var deserialized = JObject.Load(reader);
				if (deserialized.TryGetValue("message", out var message))
					toThrow = new WebException(message.ToString(), ex);
				else if (deserialized.TryGetValue("error", out var error))
					toThrow = new WebException("Cyraren cloud returned error " + error, ex);
			}
			catch (Exception)
			{
				// nevermind, we have ignored it
			}

			// The throw sits outside the try so the catch-all above cannot swallow it.
			if (toThrow != null) throw toThrow;
		}

		public static Uri CyrarenUrl { get; }

		internal HttpWebRequest CreateWebRequest(string apikey, string method)
		{
			var webRequest = (HttpWebRequest) WebRequest.Create(_url);
			webRequest.Method = method;
			// The key is sent as a bearer token on every request, HEAD and GET alike.
			webRequest.Headers.Add("Authorization","Bearer " + apikey);
			return webRequest;
		}

		/// <summary>
		/// Returns the value from consumer.Consume, or -1 when the factory returned no consumer.
		/// </summary>
		public long Download<T>(string apikey, Func<HttpWebResponse, object?, T?> consumerFactory, object? state, bool useHeadRequest)
			where T : struct, ISynchronousStreamConsumer<long>
		{
			if (string.IsNullOrWhiteSpace(apikey))
				throw new ArgumentNullException(nameof(apikey));
			if (consumerFactory == null) throw new ArgumentNullException(nameof(consumerFactory));

			// T is a struct, so T? is Nullable<T>, and HasValue tells whether the factory wants
			// the body.
			T? consumer = default;
			HttpWebRequest request;
			if (useHeadRequest)
			{
				request = CreateWebRequest(apikey, "HEAD");
				try
				{
					// The HEAD response is disposed before the GET is sent; only the consumer
					// built from its headers is carried forward.
					using var response = (HttpWebResponse) request.GetResponse();
					consumer = consumerFactory(response, state);
					if (!consumer.HasValue)
					{
						//no need to consume
						return -1;
					}
				}
				catch (WebException ex)
				{
					if (ex.Response != null) ThrowForCyrarenError(_url, ex);
					throw;
				}
			}

			request = CreateWebRequest(apikey, "GET");
			try
			{
				using var response = (HttpWebResponse) request.GetResponse();
				// Without a HEAD request, the consumer is built from the GET response's own
				// headers.
				if (!useHeadRequest)
				{
					consumer = consumerFactory(response, state);
					if (!consumer.HasValue)
					{
						//no need to consume
						return -1;
					}
				}

				using var stream = response.GetResponseStream();
				// The consumer is set in one of the two branches by this point, so the
				// null-forgiving operator holds.
				return consumer!.Value.Consume(stream);
			}
			catch (WebException ex)
			{
				if (ex.Response != null) ThrowForCyrarenError(_url, ex);
				throw;
			}
		}

		public IAsyncResult BeginDownload<T>
		(
			string apikey,
			Func<HttpWebResponse, object?, T?> consumerFactory,
			bool useHeadRequest,
			AsyncCallback callback,
			object? context
		) where T : class, IApmStreamConsumer<long>
		{
			if (string.IsNullOrWhiteSpace(apikey))
				throw new ArgumentNullException(nameof(apikey));

			var context_ = new CyrarenWebResourceAsyncResult<T>
			(this, apikey, consumerFactory, useHeadRequest, callback, context);
			// The request is sent before returning; a failure to start throws from here to the
			// caller of BeginDownload.
			context_.BeginAsyncOperation();
			return context_;
		}

		public long EndDownload<T>(IAsyncResult ar)
			where T : class, IApmStreamConsumer<long>
		{
			// The cast fails if ar came from BeginDownload with a different T or from another
			// source.
			var context = (CyrarenWebResourceAsyncResult<T>) ar;
			return context.EndAsyncOperation();
		}

		public Uri Uri => _url;
	}
}
