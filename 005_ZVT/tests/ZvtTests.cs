/*
 * Tests the ZVT class against an in-process Terminal from ZvtTerminal, with a new temp folder per
 * test for ZVT.json, the receipt files and ZVT_Protocol.txt. The constructor sets the German
 * culture, starts the terminal, writes the settings with its port, and only then creates the ZVT
 * object pointed at that file. Settings can rewrite the file with extra keys, which the next
 * operation reads. Results are separated by semicolons and start with True or False, and receipts
 * are read back in code page 1252. Silent, Waiting and PrinterFault on the terminal set up the
 * error cases.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Xunit;
using ZvtTerminal;

namespace ZVT.Tests
{
    public class ZvtTests : IDisposable
    {
        /// <summary>
        /// The general error text the operations give when the terminal reports a failure.
        /// </summary>
        private const string Allgemein = "Es ist ein Fehler aufgetreten. Bitte die Anzeige am Terminal überprüfen.";
        /// <summary>
        /// Constructed with port 0; the port actually used is read from Port after Start.
        /// </summary>
        private readonly Terminal terminal = new Terminal(0);
        private readonly string folder = Path.Combine(Path.GetTempPath(), "zvt-" + Guid.NewGuid().ToString("N"));
        private readonly ZVT zvt;
        private readonly int port;

        public ZvtTests()
        {
            // The German culture of the POS that the library was written for.
            CultureInfo.DefaultThreadCurrentCulture = new CultureInfo("de-DE");
            // DefaultThreadCurrentCulture covers threads started later, such as the Task.Run in
            // SilentTerminalEndsTheOperations; the current thread already exists, so it is set on
            // its own.
            Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture;
            Directory.CreateDirectory(folder);
            terminal.Start();
            port = terminal.Port;
            Settings();
            zvt = new ZVT { E_SPEICHERORTJSON = Path.Combine(folder, "ZVT.json"), E_PASSWD_DLL = "8Hobbits=1Hobbyte" };
        }

        public void Dispose()
        {
            terminal.Stop();
        }

        /// <summary>ZVT.json for the stand-in on 127.0.0.1; more keys may follow.</summary>
        private void Settings(string more = "")
        {
            // more goes in before the closing brace, so it must begin with a comma; a key given
            // again, such as Timeout, is expected to override the earlier one.
            File.WriteAllText(Path.Combine(folder, "ZVT.json"), "{ \"IpAdresseTerminal\": \"127.0.0.1\", \"Port\": \"" + terminal.Port +
                "\", \"Timeout\": \"2\", \"SpeicherortBelege\": \"" + folder + "/\", \"SpeicherortProtokoll\": \"" + folder + "\"" + more + " }");
        }

        private string Beleg(string file)
        {
            // Receipts hold umlauts and are read as code page 1252.
            return File.ReadAllText(Path.Combine(folder, file), Encoding.GetEncoding(1252));
        }

        private static int Count(string text, string part)
        {
            // Escaping makes the spaces and digits of part match literally, and the matches do not
            // overlap.
            return Regex.Matches(text, Regex.Escape(part)).Count;
        }

        /// <summary>Each message of the terminal gets one acknowledgement: never two in a row.</summary>
        private void AcknowledgedOnce()
        {
            // The word sent:, one or more spaces and then 128 0 0 make up an acknowledgement line;
            // the pattern matches two such lines in a row.
            Assert.DoesNotMatch("sent: +128 0 0\n[^\n]* sent: +128 0 0\n", Beleg("ZVT_Protocol.txt"));
        }

        private string Pay(string amount)
        {
            zvt.E_AMOUNT = amount;
            return zvt.Authorization();
        }

        [Fact]
        public void RegistrationLogsTheBytes()
        {
            Assert.Equal("True;", zvt.Registration());
            // The protocol logs each byte sent as a decimal number, after sent: and padding.
            Assert.Contains("sent:      6 0 6 0 0 0 182 9 120", File.ReadAllText(Path.Combine(folder, "ZVT_Protocol.txt")));
        }

        [Fact]
        public void AuthorizationWritesMerchantAndCustomerReceipt()
        {
            // The fields are True, an empty message, 10, the card name, the merchant and customer
            // receipt files, and receipt number 0001.
            Assert.Equal("True;;10;girocard;H0000010001.fenbenix;K0000010001.fenbenix;0001", Pay("1250"));
            Assert.StartsWith("H-Ä-N-D-L-E-R-B-E-L-E-G", Beleg("H0000010001.fenbenix"));
            // 1250 cents are shown as 12,50 with the German decimal comma.
            Assert.Contains("EUR 12,50", Beleg("H0000010001.fenbenix"));
            Assert.StartsWith("-K-U-N-D-E-N-B-E-L-E-G-", Beleg("K0000010001.fenbenix"));
        }

        [Fact]
        public void RepeatReceiptWritesTheDuplicate()
        {
            // 27 50 in the amount of the status must be read as data, not as a result code.
            Pay("2750");
            // The duplicate goes to a file with the prefix R and the same number as the payment.
            Assert.Equal("True;;R0000010001.fenbenix;0001", zvt.RepeatReceipt());
            Assert.StartsWith("D-U-P-L-I-K-A-T" + Environment.NewLine + "H-Ä-N-D-L-E-R-B-E-L-E-G", Beleg("R0000010001.fenbenix"));
            AcknowledgedOnce();
        }

        [Fact]
        public void DiagnosisWritesItsReceipt()
        {
            // Field 2 holds the receipt file name, which starts with D-Bemerkung.
            string[] result = zvt.Diagnosis().Split(';');
            Assert.Equal("True", result[0]);
            Assert.StartsWith("D-Bemerkung", result[2]);
            Assert.StartsWith("Diagnose", Beleg(result[2]));
            Assert.Contains("Verbindung geprüft", Beleg(result[2]));
        }

        [Fact]
        public void EndOfDayTotalsThePeriod()
        {
            // 27 50 in the total of the status must be read as data, not as a result code.
            Pay("2750");
            // The number in the file name rises with each operation: 1 for the payment, then 2 and
            // 3 for the two end-of-day runs. The second run totals nothing because the first
            // closed the period.
            Assert.Equal("True;;E0000020001.fenbenix;0001", zvt.EndOfDay());
            Assert.Contains("Kartenzahlung 1 Stk EUR 27,50", Beleg("E0000020001.fenbenix"));
            Assert.Equal("True;;E0000030001.fenbenix;0001", zvt.EndOfDay());
            Assert.Contains("Summe EUR 0,00", Beleg("E0000030001.fenbenix"));
        }

        [Fact]
        public void LogOut()
        {
            Assert.Equal("True;", zvt.LogOut());
        }

        [Fact]
        public void RefundWritesItsReceipts()
        {
            zvt.E_AMOUNT = "500";
            // A refund result has 05 where a payment has 10, and a refund writes merchant and
            // customer receipts too.
            Assert.Equal("True;;05;girocard;H0000010001.fenbenix;K0000010001.fenbenix;0001", zvt.Refund());
            Assert.Contains("Gutschrift", Beleg("K0000010001.fenbenix"));
            AcknowledgedOnce();
        }

        [Fact]
        public void ReversalTakesBackABookingOnce()
        {
            Pay("1250");
            zvt.E_RECEIPTNUMBER = "0001";
            // The reversal is the second operation, so its files and its receipt number carry 2.
            Assert.Equal("True;;05;girocard;H0000020002.fenbenix;K0000020002.fenbenix;0002", zvt.Reversal());
            Assert.Contains("Storno", Beleg("H0000020002.fenbenix"));

            // Reversing 0001 again is refused, and so is the unknown 0099.
            Assert.StartsWith("False;already reversed;", zvt.Reversal());
            zvt.E_RECEIPTNUMBER = "0099";
            Assert.StartsWith("False;reversal not possible;", zvt.Reversal());
        }

        [Fact]
        public void ReprintListsTheBookingsOfTheRange()
        {
            Pay("1250");
            Pay("300");
            zvt.E_REPRINTFROM = "0002";
            zvt.E_REPRINTTO = "0009";
            // The range 0002 to 0009 holds only the second payment of 3,00, and the file carries
            // that booking's number.
            Assert.Equal("True;;N0000020002.fenbenix;0002", zvt.Reprint());
            Assert.Contains("Kartenzahlung EUR 3,00", Beleg("N0000020002.fenbenix"));
            Assert.DoesNotContain("12,50", Beleg("N0000020002.fenbenix"));

            // Once it has returned, it sends no more timer ticks (84 9C 00) to the terminal.
            string protocol = Beleg("ZVT_Protocol.txt");
            // 2.5 s spans more than two of the 1 s ticks, so any tick sent after the return would
            // change the protocol.
            Thread.Sleep(2500);
            Assert.Equal(protocol, Beleg("ZVT_Protocol.txt"));
        }

        [Fact]
        public void VersionAndSettingsFromTheFile()
        {
            Assert.Equal(typeof(ZVT).Assembly.GetName().Version.ToString(), zvt.GetVersion());
            // The file is read by the next operation, so Registration runs before the getters.
            Settings(", \"PrintByECR\": \"0\"");
            zvt.Registration();
            Assert.Equal(folder + "/", zvt.GetSpeicherortBeleg());
            Assert.Equal(folder, zvt.GetSpeicherortProtokoll());
            Assert.Equal("0", zvt.GetPrintByECR());
            // PrintAdminByECR is absent from the file and reads 1.
            Assert.Equal("1", zvt.GetPrintAdminByECR());
        }

        [Fact]
        public void WrongDllPasswordSendsNothing()
        {
            zvt.E_PASSWD_DLL = "falsch";
            // An empty result and no protocol file show that nothing was sent or logged.
            Assert.Equal("", zvt.Diagnosis());
            Assert.False(File.Exists(Path.Combine(folder, "ZVT_Protocol.txt")));
        }

        [Fact]
        public void SettingsAndConnectionErrors()
        {
            // Unparsable JSON, an IP address with a letter in it and a stopped terminal each give
            // their own message.
            File.WriteAllText(zvt.E_SPEICHERORTJSON, "{ kaputt");
            Assert.Equal("False;Fehlerhafter JSON-String. Bitte die Einstellungsdatei überprüfen.", zvt.Registration());

            File.WriteAllText(zvt.E_SPEICHERORTJSON, "{ \"IpAdresseTerminal\": \"127.0.0.x\", \"SpeicherortProtokoll\": \"" + folder + "\" }");
            Assert.Equal("False;IP-Adresse hat das falsche Format.", zvt.Registration());

            // With the terminal stopped, valid settings with its old port cannot connect.
            terminal.Stop();
            Settings();
            Assert.Equal("False;Das Gerät unter der angegebenen Adresse kann nicht erreicht werden.", zvt.Registration());
        }

        [Fact]
        public void RegistrationChecksTerminalIdCurrencyAndPassword()
        {
            // A wrong terminal ID or currency code is refused with the general text, and a wrong
            // password gives the network and authorization message.
            Settings(", \"TerminalID\": \"11111111\"");
            Assert.Equal("False;" + Allgemein, zvt.Registration());
            Settings(", \"CurrencyCode\": \"0756\"");
            Assert.Equal("False;" + Allgemein, zvt.Registration());
            Settings(", \"Passwort\": \"123456\"");
            Assert.Equal("False;Fehler mit dem Netzwerk/ der Berechtigung.", zvt.Registration());
        }

        [Fact]
        public void AuthorizationAboveTheLimitIsRefused()
        {
            // 100001 cents, that is 1000,01 EUR, is above the limit the terminal enforces.
            Assert.StartsWith("False;maximum amount exceeded;", Pay("100001"));
        }

        [Fact]
        public async Task SilentTerminalEndsTheOperations()
        {
            // The terminal never answers, and MaxStatusinformation 0 allows no intermediate
            // requests. Reprint runs on another task so that a hang ends the test after 60 s
            // instead of blocking it.
            terminal.Silent = int.MaxValue;
            Settings(", \"MaxStatusinformation\": \"0\"");
            Task<string> reprint = Task.Run(() =>
            {
                zvt.E_REPRINTFROM = "0001";
                zvt.E_REPRINTTO = "0001";
                return zvt.Reprint();
            });
            Assert.Same(reprint, await Task.WhenAny(reprint, Task.Delay(60000)));
            // Such a failure carries two empty fields after the message.
            Assert.Equal("False;" + Allgemein + ";;", await reprint);
            Assert.Equal("False;" + Allgemein + ";;", zvt.Diagnosis());
        }

        [Fact]
        public void AnAbsentCustomerGetsTheConfiguredIntermediateRequests()
        {
            // The customer leaves after the intermediate status: each operation sends its
            // MaxStatusinformation intermediate requests (84 9C 00), one a tick, and then gives up.
            Settings(", \"MaxStatusinformation\": \"2\"");
            string protocol = Path.Combine(folder, "ZVT_Protocol.txt");
            // The protocol is deleted and Waiting is set before each operation, so each count
            // covers one operation; 132 156 0 is 84 9C 00 in decimal.
            Func<Func<string>, int> requests = operation =>
            {
                File.Delete(protocol);
                terminal.Waiting = 1;
                operation();
                return Count(File.ReadAllText(protocol), "sent:      132 156 0");
            };
            Assert.Equal(2, requests(zvt.RepeatReceipt));
            Assert.Equal(2, requests(() => Pay("1250")));
            Assert.Equal(2, requests(zvt.Refund));
            // Reversal needs a receipt number to take back.
            zvt.E_RECEIPTNUMBER = "0001";
            Assert.Equal(2, requests(zvt.Reversal));
            Assert.Equal(2, requests(zvt.EndOfDay));
        }

        [Fact]
        public void DiagnosisAndReprintWaitForTheConfiguredTicks()
        {
            // Nothing follows the acknowledgement: on a new object too, each waits 5 ticks of 1 s.
            Settings(", \"MaxStatusinformation\": \"4\"");
            Stopwatch clock = Stopwatch.StartNew();
            terminal.Waiting = 1;
            zvt.Diagnosis();
            Assert.True(clock.Elapsed > TimeSpan.FromSeconds(4));

            // A new object with only the settings path, password and range copied, so the wait
            // cannot come from state left in zvt.
            var reprint = new ZVT { E_SPEICHERORTJSON = zvt.E_SPEICHERORTJSON, E_PASSWD_DLL = zvt.E_PASSWD_DLL, E_REPRINTFROM = "0001", E_REPRINTTO = "0001" };
            clock.Restart();
            terminal.Waiting = 1;
            reprint.Reprint();
            Assert.True(clock.Elapsed > TimeSpan.FromSeconds(4));
        }

        [Fact]
        public void OneSecondTimeoutServesEveryOperation()
        {
            // A second Timeout key of 1 overrides the 2 that Settings writes.
            Settings(", \"Timeout\": \"1\"");
            Assert.StartsWith("True;", Pay("1250"));
            Assert.StartsWith("True;", zvt.RepeatReceipt());
            zvt.E_RECEIPTNUMBER = "0001";
            Assert.StartsWith("True;", zvt.Reversal());
            Assert.StartsWith("True;", zvt.Refund());
            zvt.E_REPRINTFROM = "0001";
            zvt.E_REPRINTTO = "0003";
            Assert.StartsWith("True;", zvt.Reprint());
            Assert.StartsWith("True;", zvt.EndOfDay());
        }

        [Fact]
        public void ALockedProtocolLosesNoMessage()
        {
            zvt.Registration();
            // FileShare.None keeps the protocol file locked while the payment runs, and the full
            // result, receipts included, is still expected.
            using (new FileStream(Path.Combine(folder, "ZVT_Protocol.txt"), FileMode.Open, FileAccess.Read, FileShare.None))
            {
                Assert.Equal("True;;10;girocard;H0000010001.fenbenix;K0000010001.fenbenix;0001", Pay("1250"));
            }
        }

        [Fact]
        public void UnfinishedReceiptIsFetchedOnce()
        {
            // With Silent = 1 the payment ends without receipt files, and the receipt is fetched
            // exactly once as a duplicate into the R file.
            terminal.Silent = 1;
            Assert.Equal("True;;10;girocard;;;0001", Pay("1250"));
            Assert.Equal(1, Count(Beleg("R0000010001.fenbenix"), "D-U-P-L-I-K-A-T"));
        }

        [Fact]
        public void PrinterFaultFailsTheOperation()
        {
            // A printer fault fails both a payment and a repeated receipt with the printer
            // message.
            terminal.PrinterFault = true;
            Assert.StartsWith("False;Drucker ist nicht bereit.;", Pay("1250"));
            Assert.StartsWith("False;Drucker ist nicht bereit.;", zvt.RepeatReceipt());
        }
    }
}
