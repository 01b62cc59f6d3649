/*
 * Checks that a logger built with the append-file provider writes each logged message as one line
 * of a file named for the current local day. The file is polled because the lines may reach it
 * only after the app is disposed.
 */
using WelsaLio.Logging;
using WelsaLio.Logging.Providers;
using Xunit;

namespace CSharpTests
{
    public class LoggingTests
    {
        [Fact]
        public void AppendFileProviderWritesEachLoggedLineToTheDayFile()
        {
            string folder = Path.Combine(Path.GetTempPath(), "log-" + Guid.NewGuid().ToString("N"));
            var builder = new ApplicationBuilder("LoggingTest") { LogPath = folder, LogLevel = LoggingLevel.Verbose };
            using (var app = builder.Build<AppendFileProvider>())
            {
                app.Default.Info("first line");
                app.Default.Error("second line");
            }

            string file = Path.Combine(folder, DateTime.Now.ToString("yyyyMMdd") + ".txt");
            string[] lines = Array.Empty<string>();
            // Tries up to 50 times at 100 ms each, about five seconds in all, and stops as soon as
            // two lines have been read.
            for (int i = 0; i < 50 && (lines.Length < 2); i++)
            {
                Thread.Sleep(100);
                if (File.Exists(file))
                {
                    // FileShare.ReadWrite lets the file be read while the provider may still hold
                    // it open for writing.
                    using var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
                    lines = reader.ReadToEnd().Split('\n', StringSplitOptions.RemoveEmptyEntries);
                }
            }
            Directory.Delete(folder, true);

            Assert.Equal(2, lines.Length);
            // TrimEnd drops a trailing '\r' left by a CRLF line ending once the text is split on
            // '\n'.
            Assert.EndsWith("first line", lines[0].TrimEnd());
            Assert.EndsWith("second line", lines[1].TrimEnd());
        }
    }
}
