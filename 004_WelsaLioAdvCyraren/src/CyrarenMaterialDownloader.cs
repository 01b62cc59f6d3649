/*
 * Downloads files into a destination folder and lets the caller block until every queued download
 * has finished. QueueDownload builds a DownloadContext for each new file name and checks that the
 * resolved path stays inside the folder. It then starts a task that calls BeginDownload on the
 * context's CyrarenWebResource, asking for a HEAD request first. CreateStreamConsumer uses the
 * response headers to decide whether the local file must be rewritten. OnEndDownload moves the
 * byte count or the error into the context's TaskCompletionSource, and WaitAll waits on those
 * tasks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace WelsaLio.Adv.Cyraren
{
	public sealed class CyrarenMaterialDownloader
	{
		private readonly string _destinationFolder;
		private readonly string _apiKey;
		private readonly Func<HttpWebResponse, object, Streams.ApmStreamCopier> _createStreamConsumer;
		private readonly AsyncCallback _onEndDownload;
		/// <summary>
		/// Holds each context's Tcs.Task, not the StartNew task, so waiting here covers the whole
		/// transfer.
		/// </summary>
		private readonly List<Task> _downloadingTask = new List<Task>();
		/// <summary>
		/// Keyed by the file name as passed to QueueDownload, not by the combined path.
		/// </summary>
		private readonly Dictionary<string, DownloadContext> _runningJobs = new Dictionary<string, DownloadContext>();
		private readonly CancellationTokenSource _disposeCts = new CancellationTokenSource();
		private Action<object> _downloadTask;

		public CyrarenMaterialDownloader(string destinationFolder, string apikey)
		{
			_destinationFolder = destinationFolder;
			_apiKey = apikey;
			// The delegates are created once and reused for every download, so each call does not
			// allocate a new one.
			_downloadTask = DownloadMaterial;
			_createStreamConsumer = CreateStreamConsumer;
			_onEndDownload = OnEndDownload;
		}

		private void OnEndDownload(IAsyncResult ar)
		{
			var ctx = (DownloadContext) ar.AsyncState;
			try
			{
				// Returns the consumer's byte count, or -1 when CreateStreamConsumer returned null
				// and nothing was fetched.
				var size = ctx.WebResource.EndDownload<Streams.ApmStreamCopier>(ar);
				ctx.Tcs.SetResult(size);
			}
			catch (Exception ex)
			{
				ctx.Tcs.SetException(ex);
			}
		}

		/// <summary>
		/// Returns null, meaning skip the body, when the local file matches the server's headers.
		/// </summary>
		private Streams.ApmStreamCopier CreateStreamConsumer(HttpWebResponse arg, object state)
		{
			var ctx = (DownloadContext) state;
			var contentLength = arg.ContentLength;
			var lastWrite = arg.LastModified.ToUniversalTime();
			var file = new FileInfo(ctx.Filename);
			// A rewrite is needed when the file is missing, its length differs from
			// Content-Length, or the server's Last-Modified is newer. Example: a local 1000-byte
			// file with header 1000 and an older Last-Modified gives null and a result of -1. A
			// missing Content-Length reads as -1 and always forces a rewrite.
			if
			(
				!file.Exists
				|| file.Length != contentLength
				|| lastWrite > file.LastWriteTimeUtc
			)
			{
				// FileMode.Create truncates an existing file before the body is copied into it.
				return new Streams.ApmStreamCopier(
					new FileStream(
						ctx.Filename,
						FileMode.Create,
						FileAccess.Write,
						FileShare.None,
						4096,
						FileOptions.Asynchronous
					),
					true
				);
			}

			return null;
		}

		private void DownloadMaterial(object? obj)
		{
			var ctx = (DownloadContext) obj!;
			try
			{
				// Errors thrown while starting the download go into Tcs below, so WaitAll reports
				// them instead of their being lost inside the started task.
				ctx.WebResource.BeginDownload(_apiKey, _createStreamConsumer, true, _onEndDownload, ctx);
			}
			catch (Exception e)
			{
				ctx.Tcs.SetException(e);
			}
		}

		public void QueueDownload(string filename, Uri resourceUri)
		{
			// A file name that is already queued is ignored, so the same name is never downloaded
			// twice.
			if (_runningJobs.ContainsKey(filename))
				return;
			var destinationPath = Path.Combine(_destinationFolder, filename);
			// Example: with folder "data", the name "../x" resolves outside it, and the method
			// throws before anything is queued or recorded.
			if (!IsInsideDestinationFolder(destinationPath))
				throw new ArgumentException($"File name \"{filename}\" resolves outside the destination folder", nameof(filename));
			DownloadContext ctx = new DownloadContext(destinationPath, resourceUri);
			// The started task ends as soon as BeginDownload returns, which can be well before the
			// transfer completes.
			var t = Task.Factory.StartNew(
				_downloadTask,
				ctx,
				_disposeCts.Token,
				TaskCreationOptions.None,
				TaskScheduler.Default
			);
			_downloadingTask.Add(ctx.Tcs.Task);
			_runningJobs.Add(filename, ctx);
		}

		private bool IsInsideDestinationFolder(string path)
		{
			// An empty or null folder means the current directory. The trailing separator stops
			// "data" from matching "data2/x".
			var baseFolder = Path.GetFullPath(string.IsNullOrEmpty(_destinationFolder) ? "." : _destinationFolder);
			if (!baseFolder.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal))
				baseFolder += Path.DirectorySeparatorChar;
			var fullPath = Path.GetFullPath(path);
			// The length check rejects a path that equals the folder itself, such as an empty file
			// name.
			return fullPath.Length > baseFolder.Length
				&& fullPath.StartsWith(baseFolder, StringComparison.Ordinal);
		}

		public void WaitAll()
		{
			if (_downloadingTask.Count == 0)
				return;
			// Task.WaitAll throws an AggregateException if any download failed.
			Task.WaitAll(_downloadingTask.ToArray());
		}

		/// <summary>
		/// Per-file state passed as the task state and as the APM state through BeginDownload,
		/// CreateStreamConsumer and OnEndDownload.
		/// </summary>
		private class DownloadContext
		{
			public DownloadContext(string filename, Uri uri)
			{
				Filename = filename;
				Uri = uri;
				Tcs = new TaskCompletionSource<long>();
				WebResource = new CyrarenWebResource(uri);
			}

			public CyrarenWebResource WebResource { get; }
			public TaskCompletionSource<long> Tcs { get; }
			public string Filename { get; }
			public Uri Uri { get; }
		}
	}
}
