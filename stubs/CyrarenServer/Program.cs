// A plain stand-in for the Cyraren cloud, not that service. `CyrarenServer FOLDER` serves the files
// below FOLDER on port 45998 (the port of CyrarenWebResource.CyrarenUrl), for every host name:
// GET and HEAD with Content-Length, Last-Modified and Content-Type; a path that ends in '/' answers
// with that folder's list.xml. A request without a bearer key gets 401, a missing file 404, each
// with a JSON body {"message": "..."}. Each request is written to the console.
using System.Net;
using System.Text;
using System.Text.Json;

namespace CyrarenServer
{
	internal static class Program
	{
		private static int Main(string[] args)
		{
			if (args.Length != 1 || !Directory.Exists(args[0]))
			{
				Console.Error.WriteLine("Usage: CyrarenServer FOLDER");
				return 1;
			}

			var root = Path.GetFullPath(args[0]);
			using var listener = new HttpListener();
			listener.Prefixes.Add("http://+:45998/");
			listener.Start();
			Console.WriteLine("Serving " + root + " on port 45998");
			while (true)
			{
				Answer(root, listener.GetContext());
			}
		}

		private static void Answer(string root, HttpListenerContext context)
		{
			var request = context.Request;
			var response = context.Response;
			var authorization = request.Headers["Authorization"] ?? string.Empty;
			var path = Path.Combine(root, Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart('/'));
			if (path.EndsWith('/')) path = Path.Combine(path, "list.xml");

			if (!authorization.StartsWith("Bearer ", StringComparison.Ordinal))
				Refuse(response, 401, "A bearer key is required.");
			else if (!File.Exists(path))
				Refuse(response, 404, "Not found: " + request.Url.AbsolutePath);
			else
			{
				var file = new FileInfo(path);
				response.ContentType = file.Extension.Equals(".xml", StringComparison.OrdinalIgnoreCase) ? "text/xml" : "application/octet-stream";
				response.ContentLength64 = file.Length;
				response.Headers[HttpResponseHeader.LastModified] = file.LastWriteTimeUtc.ToString("R");
				if (request.HttpMethod != "HEAD")
				{
					using var stream = file.OpenRead();
					stream.CopyTo(response.OutputStream);
				}
			}

			Console.WriteLine(request.HttpMethod + " " + request.Url.AbsolutePath + " " + authorization + " " + response.StatusCode);
			response.Close();
		}

		private static void Refuse(HttpListenerResponse response, int status, string message)
		{
			var body = Encoding.UTF8.GetBytes(JsonSerializer.Serialize(new { message }));
			response.StatusCode = status;
			response.ContentType = "application/json";
			response.ContentLength64 = body.Length;
			response.OutputStream.Write(body);
		}
	}
}
