namespace CSharpTests
{
    /// <summary>
    /// The program started as a user starts it, through Program.Main, with configuration files
    /// written here and the MariaDB of the test settings; what it did is read from its log.
    /// Program.Main logs into one static stream, so every class that calls it shares this collection.
    /// </summary>
    [Xunit.Collection("ZelosDb Program.Main")]
    public class ZelosDbProgramTests : IDisposable
    {
        const string LogFolder = "/var/log/WeldaRix/ZelosDbCmd";

        readonly string _server = Setting("ZELOS_TEST_DB_SERVER");
        readonly string _user = Setting("ZELOS_TEST_DB_USER");
        readonly string _password = Setting("ZELOS_TEST_DB_PASSWORD");
        readonly string _schema = "zelos_t5_" + Guid.NewGuid().ToString("N").Substring(0, 12);
        readonly string _folder = Path.Combine(Path.GetTempPath(), "zelosdb-" + Guid.NewGuid().ToString("N"));

        public ZelosDbProgramTests()
        {
            Directory.CreateDirectory(_folder);
        }

        public void Dispose()
        {
            Execute("DROP DATABASE IF EXISTS " + _schema);
            Directory.Delete(_folder, true);
        }

        [Xunit.Fact]
        public void WithoutArgumentsTheRunLogsItAndEnds()
        {
            string log = Run(null);

            Xunit.Assert.Contains("[ERROR] No arguments specified. Exiting", log);
            Xunit.Assert.DoesNotContain("Starting command", log);
        }

        [Xunit.Fact]
        public void MaterialRotationOnASchemaThatDoesNotExistEndsInUnableToOpenDatabase()
        {
            string config = Config(_schema);

            string log = Run(config, "MATERIALROTATION", config);

            Xunit.Assert.Contains("[ERROR] Error while Zelos processing: System.Exception: Unable to open database", log);
            Xunit.Assert.Contains(_schema, log);
            Xunit.Assert.False(File.Exists(config + "_OUT"));
        }

        // The stale output is deleted only after CloseDbConnection, so its absence shows the run got
        // past both the open and the close.
        [Xunit.Fact]
        public void MaterialRotationOnAnEmptySchemaOpensAndClosesTheConnection()
        {
            Execute("CREATE DATABASE " + _schema);
            string config = Config(_schema);
            File.WriteAllText(config + "_OUT", "stale");

            string log = Run(config, "MATERIALROTATION", config);

            Xunit.Assert.Contains("Starting command: MATERIALROTATION", log);
            Xunit.Assert.DoesNotContain("[ERROR]", log);
            Xunit.Assert.False(File.Exists(config + "_OUT"));
        }

        string Config(string schema)
        {
            string path = Path.Combine(_folder, "rotation.xml");
            File.WriteAllText(path, "<ZelosDbConfiguration><Connection>" +
                $"<Server>{_server}</Server><Schema>{schema}</Schema><Prefix>ze</Prefix><User>{_user}</User><Password>{_password}</Password>" +
                "</Connection><IDScheduler>1</IDScheduler><FirstDateRecalculate>2026-01-06</FirstDateRecalculate></ZelosDbConfiguration>");
            return path;
        }

        /// <summary>
        /// Runs the program and returns the log of this run: the one written since the start that
        /// names the input file, or with no input file the one that logged no arguments.
        /// </summary>
        static string Run(string inputFile, params string[] args)
        {
            DateTime start = DateTime.Now.AddSeconds(-1);
            ZelosDb.Program.Main(args);
            string mark = inputFile == null ? "Arguments: " + Environment.NewLine : "Input file: " + inputFile + " ";
            string logs = string.Concat(Directory.GetFiles(LogFolder, "*.txt")
                .Where(f => File.GetLastWriteTime(f) >= start)
                .Select(ReadShared)
                .Where(text => text.Contains(mark)));
            Xunit.Assert.False(string.IsNullOrEmpty(logs), "no log of this run");
            return logs;
        }

        static string ReadShared(string file)
        {
            using var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
            return reader.ReadToEnd();
        }

        void Execute(string sql)
        {
            var settings = new MySql.Data.MySqlClient.MySqlConnectionStringBuilder { Server = _server, UserID = _user, Password = _password };
            using var connection = new MySql.Data.MySqlClient.MySqlConnection(settings.ConnectionString);
            connection.Open();
            using var command = new MySql.Data.MySqlClient.MySqlCommand(sql, connection);
            command.ExecuteNonQuery();
        }

        static string Setting(string name)
        {
            return Environment.GetEnvironmentVariable(name) ?? throw new InvalidOperationException(name + " is not set");
        }
    }
}
