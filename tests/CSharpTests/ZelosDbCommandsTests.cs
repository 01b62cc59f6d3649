namespace CSharpTests
{
    /// <summary>
    /// The four commands run as a user runs them, through Program.Main, on a schema loaded from the
    /// shipped 007_ZelosDb/src/schema/zelos.sql and dropped afterwards. Program.Main logs into one
    /// static stream, so every class that calls it belongs to this collection.
    /// </summary>
    [Xunit.Collection("ZelosDb Program.Main")]
    public class ZelosDbCommandsTests : IDisposable
    {
        const string LogFolder = "/var/log/WeldaRix/ZelosDbCmd";
        const string ErrorLine = "[ERROR] Error while Zelos processing: ";

        readonly string _server = Setting("ZELOS_TEST_DB_SERVER");
        readonly string _user = Setting("ZELOS_TEST_DB_USER");
        readonly string _password = Setting("ZELOS_TEST_DB_PASSWORD");
        readonly string _schema = "zelos_t6_" + Guid.NewGuid().ToString("N").Substring(0, 12);
        readonly string _folder = Path.Combine(Path.GetTempPath(), "zelosdb-" + Guid.NewGuid().ToString("N"));

        // Scheduler 1 (contract 500): detail 101 books area 1 with four slots a day, detail 102 area
        // 2 with two; scheduler 2 (contract 600) books area 1 through detail 201, material 77.
        // Materials load ordered by IDSchedulerDet: 13 (Position 2), 11 (Position 3), 12 (Position 1).
        // Material 11 is excluded on 2026-01-07. Slots are inserted out of time order.
        const string Seed = @"
INSERT INTO zeContractScheduler (ID, IDContract, MatRotation) VALUES (1, 500, ''), (2, 600, '');
INSERT INTO zeContractSchedulerDetail (ID, IDScheduler) VALUES (101, 1), (102, 1), (201, 2);
INSERT INTO zeMaterials (ID, IDScheduler, IDSchedulerDet, Position) VALUES (11, 1, 101, 3), (12, 1, 102, 1), (13, 1, 0, 2), (21, 2, 201, 1);
INSERT INTO zeMaterialValid (IDMaterial, Valid, DateFrom, DateTo) VALUES (11, 0, '2026-01-07', '2026-01-07');
INSERT INTO zeTimes (ID, Time) VALUES (1, 28800000), (2, 32400000), (3, 36000000), (4, 39600000);";

        public ZelosDbCommandsTests()
        {
            string schemaFile = File.ReadAllText(RepoFile("007_ZelosDb/src/schema/zelos.sql"));
            Directory.CreateDirectory(_folder);
            Execute(null, "CREATE DATABASE " + _schema);
            Execute(_schema, schemaFile);
        }

        public void Dispose()
        {
            Execute(null, "DROP DATABASE IF EXISTS " + _schema);
            Directory.Delete(_folder, true);
        }

        // The rotation _TimeSeek_MaterialRotation computes here, with MatRotation empty: each area
        // and day is filled by BuildDateSegments' default cycle, one code per valid material in load
        // order (ARR_NUMBER's character for its Position), joined by REC_DETAILSTRS. Slot n of a
        // day takes code n mod count, and the material with that code's Position.
        //   2026-01-05: before FirstDateRecalculate, untouched (0).
        //   2026-01-06 and -08: codes P2 P3 P1 -> 13 11 12 13 (area 1), 13 11 (area 2).
        //   2026-01-07: 11 excluded, codes P2 P1 -> 13 12 13 12 (area 1), 13 12 (area 2).
        // With one rotation record the day index never changes the start, so every day starts at
        // code 0. Scheduler 2's rows are not read and keep 77.
        [Xunit.Fact]
        public void MaterialRotationRewritesTheSchedulersSlotsFromTheFirstDateOn()
        {
            SeedSlots();
            string config = Config("rotation.xml", "<IDScheduler>1</IDScheduler><FirstDateRecalculate>2026-01-06</FirstDateRecalculate>");
            File.WriteAllText(config + "_OUT", "stale");

            string log = Run(config, "MATERIALROTATION", config);

            Xunit.Assert.DoesNotContain("[ERROR]", log);
            Xunit.Assert.False(File.Exists(config + "_OUT"));
            Xunit.Assert.Equal(
                "101/05: 0 0 0 0 | 101/06: 13 11 12 13 | 101/07: 13 12 13 12 | 101/08: 13 11 12 13 | " +
                "102/05: 0 0 | 102/06: 13 11 | 102/07: 13 12 | 102/08: 13 11 | " +
                "201/05: 77 77 | 201/06: 77 77 | 201/07: 77 77 | 201/08: 77 77",
                SlotMaterials());
        }

        // On 2026-01-08 every material is excluded: no slot of that day can be filled, each is
        // written back with IDMaterial 0 and gets one line in _OUT, naming its time, its area and
        // the three materials of which none is valid.
        [Xunit.Fact]
        public void MaterialRotationWritesOneLinePerUnfilledSlotToTheOutputFile()
        {
            SeedSlots();
            Execute(_schema, "UPDATE zeContractTime SET IDMaterial = 12 WHERE IDSchedulerDet IN (101, 102)");
            Execute(_schema, "INSERT INTO zeMaterialValid (IDMaterial, Valid, DateFrom, DateTo) VALUES (11, 0, '2026-01-08', '2026-01-08'), (12, 0, '2026-01-08', '2026-01-08'), (13, 0, '2026-01-08', '2026-01-08')");
            string config = Config("rotation.xml", "<IDScheduler>1</IDScheduler><FirstDateRecalculate>2026-01-08</FirstDateRecalculate>");

            Run(config, "MATERIALROTATION", config);

            string[] lines = File.ReadAllText(config + "_OUT").Split('\n');
            Xunit.Assert.Equal(6, lines.Length);
            Xunit.Assert.All(lines, line => Xunit.Assert.Contains("2026-01-08", line));
            Xunit.Assert.StartsWith("Urutan material pada tanggal 2026-01-08 jam 28800000 area 1 sangat singkat! Total Material 3, total validasi material 0!", lines[0]);
            Xunit.Assert.Contains("101/07: 12 12 12 12 | 101/08: 0 0 0 0 | ", SlotMaterials());
        }

        // The schema named does not exist, so a run that connected would fail to open it; the date
        // error shows the date was checked first.
        [Xunit.Fact]
        public void MaterialRotationWithABadFirstDateFailsBeforeConnecting()
        {
            string config = Config("rotation.xml", "<IDScheduler>1</IDScheduler><FirstDateRecalculate>2018-31-12</FirstDateRecalculate>", _schema + "_missing");

            string log = Run(config, "MATERIALROTATION", config);

            Xunit.Assert.Contains(ErrorLine + "System.FormatException", log);
            Xunit.Assert.DoesNotContain("Unable to open database", log);
            Xunit.Assert.False(File.Exists(config + "_OUT"));
        }

        // Both runs end where the hidden SQL leaves MettiOmaggioaScheduler and _TimeSeek with no
        // rows: the error is logged and no _OUT is written. An unknown first word runs TIMESEEK.
        [Xunit.Fact]
        public void TimeSeekReachesTheBonusCalculationOnlyWithCheckDbAndTheSeekWithout()
        {
            SeedSlots();
            const string detail = "<ID>101</ID><IDArea>1</IDArea><IDScheduler>1</IDScheduler><IDContract>500</IDContract><LstSets></LstSets><LstTime>1 2</LstTime><FromDate>2026-01-06</FromDate>";
            string checkDb = Config("check.xml", detail + "<CheckDb>true</CheckDb>");
            string seek = Config("seek.xml", detail + "<CheckDb>false</CheckDb><FromDay>3</FromDay>");

            string checkLog = Run(checkDb, "TIMESEEK", checkDb);
            string seekLog = Run(seek, seek);

            Xunit.Assert.Contains("CZelos.MettiOmaggioaScheduler(", ErrorOf(checkLog));
            Xunit.Assert.DoesNotContain("CZelos._TimeSeek(", checkLog);
            Xunit.Assert.Contains("Assuming command is TIMESEEK", seekLog);
            Xunit.Assert.Contains("CZelos._TimeSeek(", ErrorOf(seekLog));
            Xunit.Assert.False(File.Exists(checkDb + "_OUT"));
            Xunit.Assert.False(File.Exists(seek + "_OUT"));
        }

        [Xunit.Fact]
        public void ExportChecksDateFromBeforeTheExportAndThenReachesIt()
        {
            string media = Connection("MediaManagerConnection", _schema);
            string bad = Config("bad.xml", media + "<IDChannel>1</IDChannel><DaysNumber>1</DaysNumber><DateFrom>2018-31-12</DateFrom>");
            string good = Config("good.xml", media + "<IDChannel>1</IDChannel><DaysNumber>1</DaysNumber><DateFrom>2026-01-06</DateFrom>");

            string badLog = Run(bad, "EXPORT", bad);
            string[] filesAfterBad = Directory.GetFileSystemEntries(_folder);
            WelsaLio._Error.modError._Exception = null;
            string goodLog = Run(good, "EXPORT", good);

            Xunit.Assert.Contains("System.FormatException", ErrorOf(badLog));
            Xunit.Assert.Contains("ZelosUtilitiesExt.ToSExport(", ErrorOf(badLog));
            Xunit.Assert.DoesNotContain("CZelos._Export(", badLog);
            Xunit.Assert.Equal(new[] { bad, good }.OrderBy(f => f), filesAfterBad.OrderBy(f => f));
            // _Export's own Try takes what the hidden export query leaves it; any error that does
            // reach the log has to come from inside _Export. The database's last error shows the
            // exporter under _Export got as far as its advertising types (LoadAdvTypes).
            Xunit.Assert.True(!goodLog.Contains(ErrorLine) || ErrorOf(goodLog).Contains("CZelos._Export("), goodLog);
            Xunit.Assert.Contains(".zeAdvTypes' doesn't exist", WelsaLio._Error.modError._Exception?.Message);
        }

        [Xunit.Fact]
        public void RicalcolaOmaggiRecalculatesTheSchedulersOfTheConfiguredContract()
        {
            SeedSlots();
            string withSchedulers = Config("500.xml", "<IDContract>500</IDContract><FirstDateRecalculate>2026-01-06</FirstDateRecalculate>");
            string withoutSchedulers = Config("999.xml", "<IDContract>999</IDContract><FirstDateRecalculate>2026-01-06</FirstDateRecalculate>");
            string badDate = Config("bad.xml", "<IDContract>500</IDContract><FirstDateRecalculate>2018-31-12</FirstDateRecalculate>");

            string log500 = Run(withSchedulers, "RICALCOLAOMAGGI", withSchedulers);
            string log999 = Run(withoutSchedulers, "RICALCOLAOMAGGI", withoutSchedulers);
            string badLog = Run(badDate, "RICALCOLAOMAGGI", badDate);

            Xunit.Assert.Contains("CZelos.MettiOmaggioaScheduler(", ErrorOf(log500));
            Xunit.Assert.Contains("CZelos.MettiOmaggioaContratto(", ErrorOf(log500));
            Xunit.Assert.DoesNotContain("[ERROR]", log999);
            Xunit.Assert.Contains("System.FormatException", ErrorOf(badLog));
            Xunit.Assert.DoesNotContain("CZelos.MettiOmaggioaContratto(", badLog);
        }

        /// <summary>
        /// Four days from 2026-01-05, each detail's slots inserted out of time order; scheduler 1's
        /// slots start with IDMaterial 0, scheduler 2's with 77.
        /// </summary>
        void SeedSlots()
        {
            var rows = new List<string>();
            for (int day = 5; day <= 8; day++)
            {
                string date = "'2026-01-0" + day + "'";
                foreach (int time in new[] { 3, 1, 4, 2 }) rows.Add($"(101, {time}, 1, {date}, 0)");
                foreach (int time in new[] { 2, 1 }) rows.Add($"(102, {time}, 2, {date}, 0)");
                foreach (int time in new[] { 2, 1 }) rows.Add($"(201, {time}, 1, {date}, 77)");
            }
            Execute(_schema, Seed + "INSERT INTO zeContractTime (IDSchedulerDet, IDTimes, IDArea, Date, IDMaterial) VALUES " + string.Join(", ", rows));
        }

        /// <summary>
        /// IDMaterial of every slot, as "detail/day: materials in time order", details and days
        /// ascending.
        /// </summary>
        string SlotMaterials()
        {
            var groups = new List<string>();
            using var connection = Open(_schema);
            using var command = new MySql.Data.MySqlClient.MySqlCommand(
                "SELECT c.IDSchedulerDet, c.Date, c.IDMaterial FROM zeContractTime c JOIN zeTimes t ON t.ID = c.IDTimes ORDER BY c.IDSchedulerDet, c.Date, t.Time", connection);
            using var reader = command.ExecuteReader();
            string key = null;
            while (reader.Read())
            {
                string rowKey = reader.GetInt32(0) + "/" + reader.GetDateTime(1).ToString("dd") + ":";
                if (rowKey != key) groups.Add(key = rowKey);
                groups[groups.Count - 1] += " " + reader.GetInt32(2);
            }
            return string.Join(" | ", groups);
        }

        string Config(string name, string body, string schema = null)
        {
            string path = Path.Combine(_folder, name);
            File.WriteAllText(path, "<ZelosDbConfiguration>" + Connection("Connection", schema ?? _schema) + body + "</ZelosDbConfiguration>");
            return path;
        }

        string Connection(string element, string schema)
        {
            return $"<{element}><Server>{_server}</Server><Schema>{schema}</Schema><Prefix>ze</Prefix><User>{_user}</User><Password>{_password}</Password></{element}>";
        }

        /// <summary>
        /// Runs the program and returns the log of this run, the one file that names this input.
        /// </summary>
        static string Run(string inputFile, params string[] args)
        {
            DateTime start = DateTime.Now.AddSeconds(-1);
            ZelosDb.Program.Main(args);
            string logs = string.Concat(Directory.GetFiles(LogFolder, "*.txt")
                .Where(f => File.GetLastWriteTime(f) >= start)
                .Select(ReadShared)
                .Where(text => text.Contains("Input file: " + inputFile + " ")));
            Xunit.Assert.False(string.IsNullOrEmpty(logs), "no log names " + inputFile);
            return logs;
        }

        static string ErrorOf(string log)
        {
            int at = log.IndexOf(ErrorLine, StringComparison.Ordinal);
            Xunit.Assert.True(at >= 0, "no error logged:\n" + log);
            return log.Substring(at);
        }

        static string ReadShared(string file)
        {
            using var reader = new StreamReader(new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite));
            return reader.ReadToEnd();
        }

        void Execute(string schema, string sql)
        {
            using var connection = Open(schema);
            using var command = new MySql.Data.MySqlClient.MySqlCommand(sql, connection);
            command.ExecuteNonQuery();
        }

        MySql.Data.MySqlClient.MySqlConnection Open(string schema)
        {
            var settings = new MySql.Data.MySqlClient.MySqlConnectionStringBuilder { Server = _server, UserID = _user, Password = _password };
            if (schema != null) settings.Database = schema;
            var connection = new MySql.Data.MySqlClient.MySqlConnection(settings.ConnectionString);
            connection.Open();
            return connection;
        }

        static string Setting(string name)
        {
            return Environment.GetEnvironmentVariable(name) ?? throw new InvalidOperationException(name + " is not set");
        }

        static string RepoFile(string relativePath)
        {
            for (var dir = new DirectoryInfo(AppContext.BaseDirectory); dir != null; dir = dir.Parent)
            {
                string candidate = Path.Combine(dir.FullName, relativePath);
                if (File.Exists(candidate)) return candidate;
            }
            throw new FileNotFoundException(relativePath);
        }
    }
}
