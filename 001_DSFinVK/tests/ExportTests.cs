/*
 * Runs the export executable under mono against temporary SQLite databases and checks the CSV
 * files it writes, and also calls the query and CSV classes directly. Each test instance works in
 * its own temporary folder with an out subfolder, made in the constructor and deleted with
 * everything in it by Dispose. Database and Kasse build database files from SQL and return
 * connection strings, Start launches the program, and ExportUntil polls the output because the
 * process is killed rather than left to finish. The query tests set the static
 * Form1.I_CONNECTIONSTRING before they create DBAbfragen.
 */
using System;
using System.Collections;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using Mono.Data.Sqlite;
using Xunit;

namespace DSFinVK.Tests
{
    public class ExportTests : IDisposable
    {
        /// <summary>
        /// A fresh GUID in the name keeps test instances that run in parallel or one after another
        /// from sharing databases or output.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), "dsfinvk-" + Guid.NewGuid().ToString("N"));
        private readonly string output;

        public ExportTests()
        {
            output = Path.Combine(dir, "out");
            // CreateDirectory also creates dir itself, the parent of out.
            Directory.CreateDirectory(output);
        }

        public void Dispose()
        {
            Directory.Delete(dir, true);
        }

        private static string Here(string file)
        {
            // schema.sql and DSFinVK.exe are looked up in the test assembly's folder, so both must
            // be copied there with the build.
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file);
        }

        /// <summary>A SQLite database made by the given SQL (schema.sql when none is given).</summary>
        private string Database(string name, string sql)
        {
            // Opening the connection creates the file, and the whole SQL text, several statements
            // separated by semicolons, runs in one ExecuteNonQuery. The connection string is
            // returned rather than the path because the program's -c arguments and Form1 take it.
            string file = Path.Combine(dir, name);
            using (var connection = new SqliteConnection("Data Source=" + file))
            using (var command = new SqliteCommand(sql, connection))
            {
                connection.Open();
                command.ExecuteNonQuery();
            }
            return "Data Source=" + file;
        }

        private string Kasse(string name, string rows)
        {
            // The rows are appended straight after the schema text, so schema.sql has to end with
            // a complete statement for the inserts to parse.
            return Database(name, File.ReadAllText(Here("schema.sql")) + rows);
        }

        private static Process Start(params string[] args)
        {
            // Every argument, the executable path first, is wrapped in double quotes and joined by
            // spaces, so paths with spaces stay one argument; an argument must not contain a
            // double quote itself.
            var info = new ProcessStartInfo("mono", string.Join(" ", new[] { Here("DSFinVK.exe") }.Concat(args).Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false
            };
            // Environment variables only take effect with UseShellExecute false; MONO_IOMAP=all
            // lets Mono resolve paths case-insensitively and with backslashes.
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            return Process.Start(info);
        }

        /// <summary>Runs the export until the last table holds the rows of the given register.</summary>
        private void ExportUntil(string register, params string[] args)
        {
            using (Process program = Start(args))
            {
                // The last table of the last database is written last.
                string last = Path.Combine(output, "transactions_tse.csv");
                // At most 600 waits of 100 ms, about 60 s. The loop ends early once
                // transactions_tse.csv exists and contains the register ID, which in the first
                // test is K2 from the second database's TSE row.
                for (int i = 0; i < 600 && !(File.Exists(last) && File.ReadAllText(last).Contains(register)); i++)
                {
                    Thread.Sleep(100);
                }
                // A short grace period before Kill, which ends the process without waiting for it;
                // if the loop ran out, the program is killed anyway and the assertions then fail.
                Thread.Sleep(500);
                program.Kill();
            }
        }

        private string[] Lines(string file)
        {
            return File.ReadAllLines(Path.Combine(output, file));
        }

        private static ArrayList List(params object[] items)
        {
            // The query methods take their field, sign and value lists as ArrayList.
            return new ArrayList(items);
        }

        [Fact]
        public void ExportAppendsTheRowsOfEveryDatabaseInRange()
        {
            // Of these rows only BON_ID 1 should be exported: 2 carries Z_NR 8, which -ka 7
            // excludes, and 3 lies in 2025, outside -df and -dt.
            string kasse1 = Kasse("kasse1.db",
                "INSERT INTO Bonkopf (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID) VALUES ('K1', '2024-03-01T10:00', 7, 1), ('K1', '2024-03-02T10:00', 8, 2), ('K1', '2025-01-05T10:00', 7, 3);");
            // BON_ID 11 is in range and 12 is in 2023; the TSE row for K2 is what ExportUntil
            // waits for in transactions_tse.csv.
            string kasse2 = Kasse("kasse2.db",
                "INSERT INTO Bonkopf (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID) VALUES ('K2', '2024-06-01T10:00', 7, 11), ('K2', '2023-12-31T10:00', 7, 12);" +
                "INSERT INTO TSE_Transaktionen (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID) VALUES ('K2', '2024-06-01T10:00', 7, 11);");
            // An existing output file is expected to be moved to Backup with the .fenbenix suffix
            // before the new one is written.
            File.WriteAllText(Path.Combine(output, "transactions.csv"), "alt");

            ExportUntil("K2", "-c0", kasse1, "-c1", kasse2, "-p", "CHANGE_ME_PASSWORD", "-df", "2024-01-01", "-dt", "2024-12-31",
                "-ka", "7", "-ao", output, "-l", "1", "-u", "1");

            // One CSV per table, 20 in all, counting tables without rows.
            Assert.Equal(20, Directory.GetFiles(output, "*.csv").Length);
            Assert.Equal("alt", File.ReadAllText(Path.Combine(output, "Backup", "transactions.csv.fenbenix")));
            string[] transactions = Lines("transactions.csv");
            Assert.StartsWith("Z_KASSE_ID;Z_ERSTELLUNG;Z_NR;BON_ID;BON_NR;", transactions[0]);
            // Column 3 is BON_ID. The rows of the first database come before those of the second,
            // so the second database's rows are appended after them.
            Assert.Equal(new[] { "1", "11" }, transactions.Skip(1).Select(line => line.Split(';')[3]));
            // A table without rows still gets its header line.
            Assert.Equal(new[] { "Z_KASSE_ID;Z_ERSTELLUNG;Z_NR;ZAHLART_WAEH;ZAHLART_BETRAG_WAEH" }, Lines("cash_per_currency.csv"));
        }

        [Fact]
        public void WrongPasswordExportsNothingAndNoArgumentsEnds()
        {
            string kasse = Kasse("kasse.db", "INSERT INTO Bonkopf (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR) VALUES ('K1', '2024-03-01', 7);");
            using (Process program = Start("-c0", kasse, "-p", "falsch", "-df", "2024-01-01", "-dt", "2024-12-31", "-ao", output, "-l", "1", "-u", "1"))
            {
                // With a wrong password the program ends on its own within 30 s and writes
                // nothing, not even a Backup folder.
                Assert.True(program.WaitForExit(30000));
            }
            Assert.Empty(Directory.GetFileSystemEntries(output));

            // Started without any arguments, the program must end by itself as well.
            using (Process program = Start())
            {
                Assert.True(program.WaitForExit(30000));
            }
        }

        [Fact]
        public void AFailingTableKeepsItsOldFileAndTheOthersAreExported()
        {
            // An older database whose Bonpos lacks GTIN; a folder stands where pa.csv would be written.
            string kasse = Kasse("kasse.db", "DROP TABLE Bonpos; CREATE TABLE Bonpos (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID);" +
                "INSERT INTO Bonkopf (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID) VALUES ('K1', '2024-03-01T10:00', 7, 1);" +
                "INSERT INTO TSE_Transaktionen (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID) VALUES ('K1', '2024-03-01T10:00', 7, 1);");
            // Because the Bonpos export fails, lines.csv keeps its old content and no backup of it
            // is made.
            File.WriteAllText(Path.Combine(output, "lines.csv"), "alt");
            // A folder named pa.csv makes writing that file fail.
            Directory.CreateDirectory(Path.Combine(output, "pa.csv"));

            ExportUntil("K1", "-c0", kasse, "-p", "CHANGE_ME_PASSWORD", "-df", "2024-01-01", "-dt", "2024-12-31", "-ao", output, "-l", "1", "-u", "1");

            Assert.Equal("alt", File.ReadAllText(Path.Combine(output, "lines.csv")));
            Assert.False(File.Exists(Path.Combine(output, "Backup", "lines.csv.fenbenix")));
            // The count is 19 and not 20 because pa.csv is a folder, which GetFiles does not
            // count, while lines.csv still counts with its old text.
            Assert.Equal(19, Directory.GetFiles(output, "*.csv").Length);
        }

        [Fact]
        public void WhereJoinsFieldSignAndValueWithAnd()
        {
            // The static connection string must be set before the query runs. Of BON_ID 1 to 4,
            // the date range keeps 2 and 3, and the third condition, an empty field with the sign
            // BON_ID <>, drops 3; the count without it gives 2.
            Form1.I_CONNECTIONSTRING = Kasse("kasse.db",
                "INSERT INTO Bonkopf (Z_KASSE_ID, Z_ERSTELLUNG, Z_NR, BON_ID) VALUES ('K1', '2024-01-01', 1, 1), ('K1', '2024-05-01', 1, 2), ('K1', '2024-05-02', 1, 3), ('K1', '2025-01-01', 1, 4);");
            var query = new DBAbfragen();

            // An empty field name leaves the whole left-hand side to the sign.
            DataTable rows = query.DBAbfrage("Bonkopf", List("Z_ERSTELLUNG", "Z_ERSTELLUNG", ""), List(">=", "<=", "BON_ID <>"),
                List("2024-02-01", "2024-12-31", 3), 100000, 0, true);

            // SQLite integers come back as Int64, hence 2L.
            Assert.Equal(new object[] { 2L }, rows.Rows.Cast<DataRow>().Select(row => row["BON_ID"]));
            Assert.Equal(2, query.DBAbfragenCount("Bonkopf", List("Z_ERSTELLUNG", "Z_ERSTELLUNG"), List(">=", "<="), List("2024-02-01", "2024-12-31"), true));
        }

        [Fact]
        public void ColumnsComeFromTheTableListAndZNrIsComparedAsNumber()
        {
            // Columns without a type compare 7 and '7' as different values.
            Form1.I_CONNECTIONSTRING = Database("kasse.db",
                "CREATE TABLE Stamm_USt (EXTRA, UST_BESCHR, UST_SATZ, UST_SCHLUESSEL, Z_NR, Z_ERSTELLUNG, Z_KASSE_ID);" +
                "INSERT INTO Stamm_USt VALUES ('x', 'Regelsatz', 19, 1, 7, '2024-01-01', 'K1'), ('y', 'ermäßigt', 7, 2, 8, '2024-01-01', 'K1');");
            var query = new DBAbfragen();

            // Z_NR is given as the string 7 and still matches the stored integer 7, so the query
            // has to compare it as a number.
            DataTable rows = query.DBAbfrage("Stamm_USt", List("Z_NR"), List("="), List("7"), 100000, 0, true);

            // The columns and their order come from the table list: EXTRA is left out, and the
            // order differs from the table's own.
            Assert.Equal("Z_KASSE_ID,Z_ERSTELLUNG,Z_NR,UST_SCHLUESSEL,UST_SATZ,UST_BESCHR", string.Join(",", rows.Columns.Cast<DataColumn>().Select(c => c.ColumnName)));
            Assert.Equal("Regelsatz", Assert.Single(rows.Rows.Cast<DataRow>())["UST_BESCHR"]);
            Assert.Equal(1, query.DBAbfragenCount("Stamm_USt", List("Z_NR"), List("="), List("8"), true));
        }

        [Fact]
        public void HeaderOnlyForANewFileAndAnEmptyFileWithoutRows()
        {
            var table = new DataTable();
            table.Columns.Add("A");
            table.Columns.Add("B");
            table.Rows.Add("1", "x");
            var csv = new ExportToCSV();

            // The second call appends to a.csv without repeating the header; with the last
            // argument 1 the header is written only while the file is new.
            csv.export("a.csv", ref table, output, "0", "1");
            csv.export("a.csv", ref table, output, "0", "1");
            var empty = table.Clone();
            // An empty table gives a zero-byte file, with no header and no line break.
            csv.export("b.csv", ref empty, output, "0", "0");

            Assert.Equal(new[] { "A;B", "1;x", "1;x" }, Lines("a.csv"));
            Assert.Equal(0, new FileInfo(Path.Combine(output, "b.csv")).Length);

            // Separator, quote and line break stay inside their column.
            var text = table.Clone();
            // c.csv is written with 0 as the last argument and gets no header line.
            text.Rows.Add("Brot; hell", "Wein \"rot\"\nweiß");
            csv.export("c.csv", ref text, output, "0", "0");
            // Fields with the separator, a quote or a line break are quoted, inner quotes are
            // doubled and the line break is kept as it is; each row ends with Environment.NewLine.
            Assert.Equal("\"Brot; hell\";\"Wein \"\"rot\"\"\nweiß\"" + Environment.NewLine, File.ReadAllText(Path.Combine(output, "c.csv")));
        }
    }
}
