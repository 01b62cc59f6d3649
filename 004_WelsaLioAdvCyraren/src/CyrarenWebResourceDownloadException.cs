/*
 * Exception for a failed Cyraren resource download. It carries the resource URL in Url, alongside
 * the usual message and inner exception.
 */
using System;
#nullable enable

namespace WelsaLio.Adv.Cyraren
{
	public class CyrarenWebResourceDownloadException : Exception
	{
		public CyrarenWebResourceDownloadException(Uri url)
		{
			Url = url;
		}

		public CyrarenWebResourceDownloadException(Uri url, string message) : base(message)
		{
			Url = url;
		}

		public CyrarenWebResourceDownloadException(Uri url, string message, Exception innerException) : base(
			message,
			innerException
		)
		{
			Url = url;
		}

		protected CyrarenWebResourceDownloadException
		(
			System.Runtime.Serialization.SerializationInfo info,
			System.Runtime.Serialization.StreamingContext context
		) : base(info, context)
		{
		}

		/// <summary>
		/// Set from the constructor argument; CyrarenWebResourceAsyncResult passes the resource's
		/// resolved URL.
		/// </summary>
		public Uri Url { get; }
	}
}
