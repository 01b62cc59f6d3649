/*
 * Implements IAsyncResult for one asynchronous download by chaining request callbacks and
 * finishing through a TaskCompletionSource<long>. BeginAsyncOperation sends a HEAD or a GET
 * request. OnResponseGet builds the consumer from a response; after a HEAD it sends the GET, whose
 * response re-enters OnResponseGet. The consumer's BeginConsume reads the body, and
 * OnStreamConsumed sets the result. A failure in any callback step becomes a
 * CyrarenWebResourceDownloadException on the TaskCompletionSource. EndAsyncOperation blocks on the
 * result and disposes the stream and response.
 */
using System;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using WelsaLio.Extensions;
using WelsaLio.Streams;
#nullable enable

namespace WelsaLio.Adv.Cyraren
{
	internal sealed class CyrarenWebResourceAsyncResult<T> : IAsyncResult
		where T : class, IApmStreamConsumer<long>
	{
		private readonly CyrarenWebResource _resource;
		private readonly string _apiKey;
		private readonly bool _useHeadRequest;
		private readonly AsyncCallback? _userCallback;
		private readonly object? _asyncState;
		private readonly AsyncCallback _onResponseGet;
		private readonly Func<HttpWebResponse, object?, T?> _consumerFactory;
		private readonly AsyncCallback _onStreamConsumed;
		private readonly Action<Task<long>> _onAsyncOperationCompleted;
		/// <summary>
		/// Completed once per operation, either with the byte count, with -1 when the factory
		/// declined, or with an exception.
		/// </summary>
		private readonly TaskCompletionSource<long> _resourceDownloadTcs = new TaskCompletionSource<long>();
		private T? _consumer;
		private HttpWebResponse? _response;
		private Stream? _stream;

		public CyrarenWebResourceAsyncResult
		(
			CyrarenWebResource resource,
			string apikey,
			Func<HttpWebResponse, object?, T?> consumerFactory,
			bool useHeadRequest,
			AsyncCallback? callback,
			object? state
		)
		{
			_resource = resource;
			_apiKey = apikey;
			_useHeadRequest = useHeadRequest;
			_userCallback = callback;
			_asyncState = state;
			_consumerFactory = consumerFactory;
			_onResponseGet = OnResponseGet;
			_onStreamConsumed = OnStreamConsumed;
			_onAsyncOperationCompleted = OnAsyncOperationCompleted;
			// The user callback runs as a continuation on the default scheduler, after the result
			// or exception has been set.
			if(_userCallback != null)
			{
				_resourceDownloadTcs.Task.ContinueWith(
					_onAsyncOperationCompleted,
					CancellationToken.None,
					TaskContinuationOptions.None,
					TaskScheduler.Default
				);
			}
		}

		private bool CreateConsumer(HttpWebResponse response)
		{
			try
			{
				// The factory receives the caller's state; for CyrarenMaterialDownloader that is
				// its DownloadContext.
				_consumer = _consumerFactory(response, AsyncState);
			}
			catch (Exception ex)
			{
				SetExceptionOnTcs
					($"Unable to create stream consumer for stream {_resource.Uri}", ex);
				return false;
			}

			// A null consumer completes the operation with -1, and no GET is sent and no body is
			// read.
			if (_consumer == null)
			{
				_resourceDownloadTcs.SetResult(-1);
				return false;
			}

			return true;
		}

		private void OnAsyncOperationCompleted(Task<long> obj)
		{
			_userCallback!(this);
		}

		private void OnStreamConsumed(IAsyncResult ar)
		{
			try
			{
				var result = _consumer!.EndConsume(ar);
				_resourceDownloadTcs.SetResult(result);
			}
			catch (Exception ex)
			{
				SetExceptionOnTcs("Unable to create stream consumer", ex);
			}
		}

		private void OnResponseGet(IAsyncResult ar)
		{
			// The request is passed as the state of BeginGetResponse, so this one callback can
			// tell a HEAD response from a GET response.
			var request = (HttpWebRequest) ar.AsyncState;
			HttpWebResponse response;
			try
			{
				response = (HttpWebResponse) request.EndGetResponse(ar);
			}
			catch (Exception ex)
			{
				SetExceptionOnTcs("Cannot retrieve response", ex);
				return;
			}

			// There are three cases: a plain GET, which builds the consumer and reads; a HEAD,
			// which builds the consumer and sends the GET; and the GET after a HEAD, which reads
			// with the existing consumer.
			var consume = false;
			if (!_useHeadRequest)
			{
				_response = response;
				consume = CreateConsumer(response);
			}
			else if (StringComparer.Ordinal.Equals(request.Method, "HEAD"))
			{
				// When the HEAD response yields no consumer, CreateConsumer has already completed
				// the task.
				if (!CreateConsumer(response))
				{
					//no need to consume
					//task is already complete
					return;
				}

				try
				{
					var request2 = (HttpWebRequest) _resource.CreateWebRequest(_apiKey, "GET");
					// The GET response comes back into this method with Method "GET", so it takes
					// the final else branch.
					request2.BeginGetResponse(_onResponseGet, request2);
				}
				catch (Exception ex)
				{
					SetExceptionOnTcs("Unable to make GET resource request", ex);
				}
			}
			else
			{
				// The consumer already exists from the HEAD step, so only the response is stored.
				_response = response;
				consume = true;
			}

			if (consume)
			{
				try
				{
					// Content-Length is passed to the consumer; it reads as -1 when the header is
					// absent.
					_consumer!.ExpectedConsumedBytes = _response.ContentLength;
					_stream = _response.GetResponseStream();
					// Completion is reported to OnStreamConsumed, which sets the byte count.
					_consumer.BeginConsume(_stream, _onStreamConsumed, null);
				}
				catch (Exception ex)
				{
					SetExceptionOnTcs("Unable to retrieve resource stream", ex);
				}
			}
		}

		private void SetExceptionOnTcs(string message, Exception ex)
		{
			_resourceDownloadTcs.SetException(
				new CyrarenWebResourceDownloadException(_resource.Uri, message, ex)
			);
		}

		public void BeginAsyncOperation()
		{
			try
			{
				HttpWebRequest request;
				if(_useHeadRequest)
				{
					request = _resource.CreateWebRequest(_apiKey, "HEAD");
				}
				else
				{ // Just do a GET Request
					request = _resource.CreateWebRequest(_apiKey, "GET");
				}

				request.BeginGetResponse(_onResponseGet, request);
			}
			catch (Exception)
			{
				// Any failure to create or send the first request surfaces here as this exception
				// type, thrown to the caller of BeginDownload.
				throw new CyrarenWebResourceDownloadException(_resource.Uri, "Unable to start download operation");
			}
		}

		public long EndAsyncOperation()
		{
			try
			{
				// Task.Result blocks until completion and rethrows a failure wrapped in an
				// AggregateException.
				return _resourceDownloadTcs.Task.Result;
			}
			finally
			{
				// Disposal runs in finally, so it happens whether the result was returned or an
				// exception was thrown.
				_stream.DisposeAndForget();
				_response.DisposeAndForget();
			}
		}

		public bool IsCompleted => ((IAsyncResult) _resourceDownloadTcs).IsCompleted;
		public WaitHandle AsyncWaitHandle => ((IAsyncResult) _resourceDownloadTcs).AsyncWaitHandle;
		/// <summary>
		/// Returns the state given to BeginDownload, unchanged.
		/// </summary>
		public object? AsyncState => _asyncState;
		public bool CompletedSynchronously => ((IAsyncResult) _resourceDownloadTcs).CompletedSynchronously;
	}
}
