// Tests of 004 (WelsaLio.Adv.Cyraren) against an HttpListener on 127.0.0.1 that serves a list and
// media files made here; the placeholder host in CyrarenWebResource is never contacted.
namespace WelsaLio.Adv.Cyraren.Tests
{
    /// <summary>
    /// xUnit builds one instance per test, so every test has its own listener on a free loopback
    /// port and its own temp folder, both released in Dispose.
    /// </summary>
    public sealed class CyrarenTests : IDisposable
    {
        /// <summary>
        /// The server sends this Last-Modified value for every file, and it never changes between
        /// requests, which matches the up-to-date test expecting only a HEAD on the second run.
        /// </summary>
        private static readonly DateTime s_mediaLastModified = new DateTime(2020, 1, 2, 3, 4, 5, DateTimeKind.Utc);
        private readonly TestServer _server = new TestServer();
        /// <summary>
        /// A GUID in "N" format, 32 hex digits without hyphens, keeps the folder name unique per
        /// test.
        /// </summary>
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "cyraren-" + Guid.NewGuid().ToString("N"));

        public CyrarenTests()
        {
            Directory.CreateDirectory(_folder);
            // These are 10000 bytes counting 0 to 255 over and over, since the byte cast keeps
            // only the low eight bits.
            _server.Add("/media/spot1.mp3", "audio/mpeg", Enumerable.Range(0, 10000).Select(i => (byte) i).ToArray());
            // This uses a different pattern, i*7 truncated to a byte (i = 37 gives 259, stored as
            // 3), so mixing up the two files would fail the byte comparisons.
            _server.Add("/media/spot2.mp3", "audio/mpeg", Enumerable.Range(0, 5000).Select(i => (byte) (i * 7)).ToArray());
            // The list's download URLs point back at this server's Prefix, so the media are
            // fetched from the same listener.
            _server.Add("/api/list.xml", "text/xml", System.Text.Encoding.UTF8.GetBytes(
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><list><header>" +
                "<area_unique_identifier>6f1c2a34-5b6d-4e7f-8091-a2b3c4d5e6f7</area_unique_identifier>" +
                "<area_id>12</area_id><area_name>North</area_name></header><payload>" +
                Time(101, "20250304", 36000000, 7, "spot1.mp3", "First spot", 30000, _server.Prefix + "media/spot1.mp3", 3, "Cars", "C1", 55, 30000, "Acme", 900, "12.5") +
                Time(102, "20250305", 45015000, 8, "spot2.mp3", "Second spot", 15000, _server.Prefix + "media/spot2.mp3", 4, "Food", "F2", 56, 20000, "Bistro", 901, "7.25") +
                "</payload></list>"));
        }

        /// <summary>
        /// Builds one &lt;time&gt; element with the values inserted without XML escaping, so
        /// arguments must not contain characters such as &lt; or &amp;.
        /// </summary>
        private static string Time(long id, string date, long ms, long materialId, string file, string title, long duration,
            string url, long categoryId, string category, string extCode, long orderId, long sellLength, string customer,
            long transactionId, string price)
        {
            return $"<time><time_id>{id}</time_id><date_event>{date}</date_event><time_ms>{ms}</time_ms>" +
                   $"<material_id>{materialId}</material_id><material_filename>{file}</material_filename>" +
                   $"<material_title>{title}</material_title><material_duration>{duration}</material_duration>" +
                   $"<download_url>{url}</download_url><category_id>{categoryId}</category_id>" +
                   $"<category_name>{category}</category_name><category_extcode>{extCode}</category_extcode>" +
                   $"<order_id>{orderId}</order_id><sell_length>{sellLength}</sell_length>" +
                   $"<customer_name>{customer}</customer_name><transaction_id>{transactionId}</transaction_id>" +
                   $"<price>{price}</price></time>";
        }

        /// <summary>
        /// Closing the listener first ends the Serve loop; then the folder is removed together with
        /// every downloaded file.
        /// </summary>
        public void Dispose()
        {
            _server.Dispose();
            Directory.Delete(_folder, true);
        }

        /// <summary>
        /// The state argument carries the parser into the factory, which builds the consumer from
        /// it and the response's ContentLength. The returned length is expected to equal the list
        /// body's byte count.
        /// </summary>
        private Xml.CyrarenXmlParser DownloadList()
        {
            var parser = new Xml.CyrarenXmlParser();
            var resource = new CyrarenWebResource(new Uri(_server.Prefix + "api/list.xml"));
            long length = resource.Download<Xml.CyrarenXmlSynchronousStreamConsumer>("the-key",
                (response, state) => new Xml.CyrarenXmlSynchronousStreamConsumer((Xml.CyrarenXmlParser) state, response.ContentLength),
                parser, false);
            Xunit.Assert.Equal(_server.Files["/api/list.xml"].Body.Length, length);
            return parser;
        }

        [Xunit.Fact]
        public void DownloadedListIsParsedIntoTimes()
        {
            var parser = DownloadList();

            // Single also proves that the list download made exactly one request.
            Xunit.Assert.Equal("Bearer the-key", _server.Authorizations.Single());
            Xunit.Assert.Equal(new Guid("6f1c2a34-5b6d-4e7f-8091-a2b3c4d5e6f7"), parser.Header.Area.Guid);
            Xunit.Assert.Equal(12, parser.Header.Area.Id);
            Xunit.Assert.Equal("North", parser.Header.Area.Name);
            var times = parser.EnumerateTimes().ToList();
            Xunit.Assert.Equal(2, times.Count);
            var t = times[0];
            Xunit.Assert.Equal(101, t.Id);
            Xunit.Assert.Equal(new DateTime(2025, 3, 4), t.EventDate);
            // 36000000 ms divided by 3600000 ms per hour gives ten hours.
            Xunit.Assert.Equal(new TimeSpan(10, 0, 0), t.EventTime);
            Xunit.Assert.Equal(7, t.Material.Id);
            Xunit.Assert.Equal("spot1.mp3", t.Material.Filename);
            Xunit.Assert.Equal("First spot", t.Material.Title);
            // material_duration 30000 ms is expected back as 30 seconds.
            Xunit.Assert.Equal(TimeSpan.FromSeconds(30), t.Material.Duration);
            Xunit.Assert.Equal(new Uri(_server.Prefix + "media/spot1.mp3"), t.Material.DownloadUri);
            Xunit.Assert.Equal((3L, "Cars", "C1"), (t.Category.Id, t.Category.Name, t.Category.ExtCode));
            Xunit.Assert.Equal((55L, 30000L), (t.Order.Id, t.Order.SellLengthMs));
            Xunit.Assert.Equal("Acme", t.Customer.Name);
            // 12.5 and 7.25 are exact binary fractions, so comparing the parsed floats with Equal
            // is reliable.
            Xunit.Assert.Equal((900L, 12.5f), (t.Transaction.Id, t.Transaction.Price));
            t = times[1];
            Xunit.Assert.Equal(102, t.Id);
            Xunit.Assert.Equal(new DateTime(2025, 3, 5), t.EventDate);
            // 45015000 ms is 45015 s. Of that, 12 h is 43200 s, and the remaining 1815 s are 30
            // min 15 s.
            Xunit.Assert.Equal(new TimeSpan(0, 12, 30, 15), t.EventTime);
            Xunit.Assert.Equal(8, t.Material.Id);
            Xunit.Assert.Equal("spot2.mp3", t.Material.Filename);
            Xunit.Assert.Equal("Second spot", t.Material.Title);
            Xunit.Assert.Equal(TimeSpan.FromSeconds(15), t.Material.Duration);
            Xunit.Assert.Equal(new Uri(_server.Prefix + "media/spot2.mp3"), t.Material.DownloadUri);
            Xunit.Assert.Equal((4L, "Food", "F2"), (t.Category.Id, t.Category.Name, t.Category.ExtCode));
            Xunit.Assert.Equal((56L, 20000L), (t.Order.Id, t.Order.SellLengthMs));
            Xunit.Assert.Equal("Bistro", t.Customer.Name);
            Xunit.Assert.Equal((901L, 7.25f), (t.Transaction.Id, t.Transaction.Price));
        }

        [Xunit.Fact]
        public void MaterialsOfTheListAreDownloadedIntoTheFolder()
        {
            var downloader = new CyrarenMaterialDownloader(_folder, "media-key");
            foreach (var time in DownloadList().EnumerateTimes())
                downloader.QueueDownload(time.Material.Filename, time.Material.DownloadUri);
            // WaitAll is expected to block until the queued downloads end, so the files can be
            // compared right after.
            downloader.WaitAll();

            Xunit.Assert.Equal(_server.Files["/media/spot1.mp3"].Body, File.ReadAllBytes(Path.Combine(_folder, "spot1.mp3")));
            Xunit.Assert.Equal(_server.Files["/media/spot2.mp3"].Body, File.ReadAllBytes(Path.Combine(_folder, "spot2.mp3")));
            // Four requests means two per file, matching the HEAD then GET that the up-to-date
            // test expects for a file not yet on disk; the list request used a different key.
            Xunit.Assert.Equal(4, _server.Authorizations.Count(a => a == "Bearer media-key"));
        }

        [Xunit.Fact]
        public void UpToDateMaterialIsNotDownloadedAgain()
        {
            var uri = new Uri(_server.Prefix + "media/spot1.mp3");
            // The first downloader finds an empty folder and is expected to HEAD then GET. The
            // second sees the written file with the same Last-Modified and is expected to stop
            // after HEAD.
            var first = new CyrarenMaterialDownloader(_folder, "key");
            first.QueueDownload("spot1.mp3", uri);
            first.WaitAll();
            var second = new CyrarenMaterialDownloader(_folder, "key");
            second.QueueDownload("spot1.mp3", uri);
            second.WaitAll();

            // Methods holds only /media/ requests, in arrival order, so these three requests are
            // all the traffic to the file.
            Xunit.Assert.Equal(new[] { "HEAD", "GET", "HEAD" }, _server.Methods);
        }

        [Xunit.Fact]
        public void MissingMaterialSurfacesAsDownloadExceptionWithItsUrl()
        {
            var uri = new Uri(_server.Prefix + "media/missing.mp3");
            var downloader = new CyrarenMaterialDownloader(_folder, "key");
            downloader.QueueDownload("missing.mp3", uri);

            // The path has no Files entry, so the server answers 404. The failure is expected at
            // WaitAll, wrapped in an AggregateException; Flatten unwraps nested aggregates before
            // Single demands exactly one inner exception.
            var ex = Xunit.Assert.Throws<AggregateException>(downloader.WaitAll);
            var download = Xunit.Assert.IsType<CyrarenWebResourceDownloadException>(ex.Flatten().InnerExceptions.Single());
            Xunit.Assert.Equal(uri, download.Url);
            Xunit.Assert.False(File.Exists(Path.Combine(_folder, "missing.mp3")));
        }

        [Xunit.Fact]
        public void JsonErrorBodyBecomesTheWebExceptionMessage()
        {
            // Registered with status 401, so the server sends this JSON body together with an
            // error status.
            _server.Add("/api/denied.xml", "application/json", System.Text.Encoding.UTF8.GetBytes("{\"message\":\"Invalid api key\"}"), 401);
            var resource = new CyrarenWebResource(new Uri(_server.Prefix + "api/denied.xml"));

            // A null state is fine here because the factory builds its own parser and never reads
            // state.
            var ex = Xunit.Assert.Throws<System.Net.WebException>(() => resource.Download<Xml.CyrarenXmlSynchronousStreamConsumer>("bad-key",
                (response, state) => new Xml.CyrarenXmlSynchronousStreamConsumer(new Xml.CyrarenXmlParser(), response.ContentLength),
                null, false));
            Xunit.Assert.Equal("Invalid api key", ex.Message);
        }

        [Xunit.Fact]
        public void FileNameOutsideTheFolderIsRejected()
        {
            var downloader = new CyrarenMaterialDownloader(_folder, "key");
            // The relative segment would leave the folder, so QueueDownload is expected to throw
            // before any request is made, which the empty Methods list confirms.
            Xunit.Assert.Throws<ArgumentException>(() => downloader.QueueDownload("../escape.mp3", new Uri(_server.Prefix + "media/spot1.mp3")));
            Xunit.Assert.Empty(_server.Methods);
        }

        // Serves the added files (HEAD and GET, with a fixed Last-Modified); any other path is a 404.
        private sealed class TestServer : IDisposable
        {
            private readonly System.Net.HttpListener _listener = new System.Net.HttpListener();
            /// <summary>
            /// Keyed by exact AbsolutePath, with the status each entry answers with.
            /// </summary>
            public readonly Dictionary<string, (string ContentType, byte[] Body, int Status)> Files = new();
            /// <summary>
            /// Method of each /media/ request, in the order received.
            /// </summary>
            public readonly List<string> Methods = new();
            /// <summary>
            /// Authorization header of every request, null when the client sent none.
            /// </summary>
            public readonly List<string> Authorizations = new();

            public TestServer()
            {
                // Port 0 makes the OS pick a free loopback port; the probe is stopped so that
                // HttpListener can bind to it.
                var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
                probe.Start();
                int port = ((System.Net.IPEndPoint) probe.LocalEndpoint).Port;
                probe.Stop();
                // HttpListener prefixes must end in '/', and the tests append relative paths such
                // as "api/list.xml" to this prefix.
                Prefix = $"http://127.0.0.1:{port}/";
                _listener.Prefixes.Add(Prefix);
                _listener.Start();
                // Serve runs in the background for the life of the server, and its task is not
                // awaited.
                Task.Run(Serve);
            }

            public string Prefix { get; }

            public void Add(string path, string contentType, byte[] body, int status = 200) => Files[path] = (contentType, body, status);

            private async Task Serve()
            {
                while (_listener.IsListening)
                {
                    System.Net.HttpListenerContext context;
                    // GetContextAsync throws once Dispose closes the listener, and returning here
                    // ends the loop.
                    try { context = await _listener.GetContextAsync(); }
                    catch (Exception) { return; }
                    var request = context.Request;
                    var response = context.Response;
                    // Both lists are filled under one lock because Serve runs on a pool thread,
                    // apart from the test.
                    lock (Methods)
                    {
                        if (request.Url!.AbsolutePath.StartsWith("/media/")) Methods.Add(request.HttpMethod);
                        Authorizations.Add(request.Headers["Authorization"]);
                    }
                    // Requests are answered one at a time, and the lookup ignores any query
                    // string.
                    if (Files.TryGetValue(request.Url.AbsolutePath, out var file))
                    {
                        response.StatusCode = file.Status;
                        response.ContentType = file.ContentType;
                        response.Headers["Last-Modified"] = s_mediaLastModified.ToString("R");
                        response.ContentLength64 = file.Body.Length;
                        // A HEAD answer keeps Content-Length and Last-Modified but carries no
                        // body.
                        if (request.HttpMethod != "HEAD")
                            await response.OutputStream.WriteAsync(file.Body);
                    }
                    else response.StatusCode = 404;
                    // Close sends the response, including a bare 404 with no body.
                    response.Close();
                }
            }

            public void Dispose() => _listener.Close();
        }
    }
}
