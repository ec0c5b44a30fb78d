// Stand-in for a ZVT payment terminal (a device that can't be had here), for 005_ZVT: TCP on
// 127.0.0.1, one thread a connection, one journal for all of them. It answers the commands that
// the library sends (registration, authorization, refund, reversal, end of day, diagnosis,
// turnover reprint, repeat receipt, log-off), skips the ECR's acknowledgements, timer ticks and
// aborts, and computes every answer from its journal: receipt numbers (BNr) and trace numbers
// (TA-Nr) count up, reversals take back payments, the end of day totals its period. Each status
// information comes after an intermediate status (04 FF) and starts with a TLV container (06).
// Start: ZvtTerminal.exe [port] [terminal id] [password] [currency code]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace ZvtTerminal
{
    public class Terminal
    {
        /// <summary>The highest amount it books, in cents.</summary>
        public const long Limit = 100000;
        private const string CardName = "girocard";
        private const byte CardType = 0x05;

        private class Booking
        {
            public string Kind;
            public long Amount;
            public int Trace;
            public int ReceiptNumber;
            public bool Reversed;
        }

        private static readonly byte[] Ack = { 0x80, 0x00, 0x00 };
        private readonly TcpListener listener;
        private readonly string terminalId;
        private readonly byte[] password;
        private readonly byte[] currency;
        private readonly string currencyName;
        private readonly List<Booking> journal = new List<Booking>();
        private int periodStart;
        private int trace;
        private int receiptNumber;
        private List<string> lastReceipt;
        private long lastAmount;
        private int lastReceiptNumber;

        public Terminal(int port, string terminalId = "54018034", string password = "000000", string currency = "0978")
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            this.terminalId = terminalId;
            this.password = Bcd(long.Parse(password), 3);
            this.currency = Bcd(long.Parse(currency), 2);
            currencyName = currency == "0978" ? "EUR" : currency == "0756" ? "CHF" : currency;
        }

        /// <summary>
        /// How many of the next commands after a registration it leaves unfinished: it sends the
        /// acknowledgement and the status, and then nothing.
        /// </summary>
        public int Silent { get; set; }

        /// <summary>
        /// How many of the next commands after a registration find the customer gone from the
        /// terminal: it sends the acknowledgement and the intermediate status, and then nothing.
        /// </summary>
        public int Waiting { get; set; }

        /// <summary>When set, the printer fails: 06 1E "Drucker ist nicht bereit." instead of receipt lines.</summary>
        public bool PrinterFault { get; set; }

        public int Port
        {
            get { return ((IPEndPoint)listener.LocalEndpoint).Port; }
        }

        public static void Main(string[] args)
        {
            var terminal = new Terminal(args.Length > 0 ? int.Parse(args[0]) : 22000, args.Length > 1 ? args[1] : "54018034",
                args.Length > 2 ? args[2] : "000000", args.Length > 3 ? args[3] : "0978");
            terminal.Start();
            Console.WriteLine("ZVT terminal stand-in on 127.0.0.1:" + terminal.Port);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start()
        {
            listener.Start();
            new Thread(Accept) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Stop();
        }

        private void Accept()
        {
            while (true)
            {
                TcpClient client;
                try
                {
                    client = listener.AcceptTcpClient();
                }
                catch (Exception)
                {
                    return;
                }
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                try
                {
                    byte[] header;
                    while ((header = Read(stream, 3)) != null)
                    {
                        byte[] data = Read(stream, header[2]);
                        // Acknowledgements, timer ticks (84 9C) and aborts (06 B6) of the ECR.
                        if (data == null || header[0] == 0x80 || header[0] == 0x84 || header[1] == 0xB6)
                        {
                            continue;
                        }
                        byte[] answer;
                        lock (journal)
                        {
                            answer = Answer(header[1], data);
                        }
                        stream.Write(answer, 0, answer.Length);
                    }
                }
                catch (IOException)
                {
                }
            }
        }

        private static byte[] Read(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (int done = 0, n; done < count; done += n)
            {
                if ((n = stream.Read(buffer, done, count - done)) == 0)
                {
                    return null;
                }
            }
            return buffer;
        }

        private byte[] Answer(byte command, byte[] data)
        {
            var answer = new MemoryStream();
            answer.Write(Ack, 0, Ack.Length);
            bool withPassword = command != 0x01 && command != 0x02 && command != 0x70;
            if (withPassword && !data.Take(3).SequenceEqual(password))
            {
                return Refuse(answer, 0x01);
            }
            if (command == 0x00)
            {
                Frame(answer, 0x06, 0x0F, new byte[] { 0x19, 0x00, 0x29 }.Concat(Bcd(long.Parse(terminalId), 4)).Concat(new byte[] { 0x49 }).Concat(currency).ToArray());
                return answer.ToArray();
            }
            if (Waiting > 0 && command != 0x02)
            {
                Waiting--;
                return Until(Execute(answer, command, data), 0xFF);
            }
            if (Silent > 0 && command != 0x02)
            {
                Silent--;
                return Until(Execute(answer, command, data), 0x0F);
            }
            return Execute(answer, command, data);
        }

        /// <summary>
        /// The acknowledgement and the frames up to the first 04 frame with the given INS; without
        /// one, the acknowledgement alone.
        /// </summary>
        private static byte[] Until(byte[] answer, byte ins)
        {
            for (int end = 3; end + 2 < answer.Length; end += 3 + answer[end + 2])
            {
                if (answer[end] == 0x04 && answer[end + 1] == ins)
                {
                    return answer.Take(end + 3 + answer[end + 2]).ToArray();
                }
            }
            return answer.Take(3).ToArray();
        }

        private byte[] Execute(MemoryStream answer, byte command, byte[] data)
        {
            switch (command)
            {
                case 0x01:
                    return Book(answer, "Kartenzahlung", Number(data, 1, 6), null);
                case 0x31:
                    return data.Skip(11).Take(2).SequenceEqual(currency) ? Book(answer, "Gutschrift", Number(data, 4, 6), null) : Refuse(answer, 0x6F);
                case 0x30:
                    Booking original = journal.FirstOrDefault(b => b.ReceiptNumber == Number(data, 4, 2) && b.Kind == "Kartenzahlung");
                    if (original == null || original.Reversed)
                    {
                        return Refuse(answer, original == null ? (byte)0xB5 : (byte)0xB4);
                    }
                    return Book(answer, "Storno", original.Amount, original);
                case 0x50:
                    EndOfDay(answer);
                    break;
                case 0x70:
                    Print(answer, new List<string> { "Diagnose", "Terminal-ID " + terminalId, "Verbindung geprüft", Now() });
                    break;
                case 0x12:
                    Reprint(answer, Number(data, 3, 2), Number(data, 5, 2));
                    break;
                case 0x20:
                    if (lastReceipt == null)
                    {
                        return Refuse(answer, 0x83);
                    }
                    Status(answer, new byte[] { 0x27, 0x00, 0x04 }.Concat(Bcd(lastAmount, 6)).Concat(new byte[] { 0x87 }).Concat(Bcd(lastReceiptNumber, 2)));
                    Print(answer, new[] { "D-U-P-L-I-K-A-T" }.Concat(lastReceipt).ToList());
                    break;
            }
            // 06 02 (log-off) gets the acknowledgement only.
            return answer.ToArray();
        }

        private byte[] Book(MemoryStream answer, string kind, long amount, Booking original)
        {
            if (amount == 0 || amount > Limit)
            {
                return Refuse(answer, amount == 0 ? (byte)0xC8 : (byte)0xC3);
            }
            var booking = new Booking { Kind = kind, Amount = amount, Trace = ++trace, ReceiptNumber = ++receiptNumber };
            if (original != null)
            {
                original.Reversed = true;
            }
            journal.Add(booking);

            var status = new List<byte> { 0x27, 0x00, 0x87 };
            status.AddRange(Bcd(booking.ReceiptNumber, 2));
            status.AddRange(new byte[] { 0x8A, CardType });
            if (kind == "Kartenzahlung")
            {
                status.AddRange(new byte[] { 0x41, CardType });
            }
            status.AddRange(new byte[] { 0x8B, (byte)(0xF0 + CardName.Length / 10), (byte)(0xF0 + CardName.Length % 10) });
            status.AddRange(Encode(CardName));
            status.Add(0x04);
            status.AddRange(Bcd(amount, 6));
            Status(answer, status);

            List<string> lines = new List<string> { kind, CardName, Money(amount), "TA-Nr " + booking.Trace.ToString("D6") + " BNr " + booking.ReceiptNumber.ToString("D4"), Now() };
            var merchant = new[] { "H-Ä-N-D-L-E-R-B-E-L-E-G", "Terminal-ID " + terminalId }.Concat(lines).ToList();
            Print(answer, new[] { "-K-U-N-D-E-N-B-E-L-E-G-", "Terminal-ID " + terminalId }.Concat(lines).Concat(merchant).ToList());
            Remember(merchant, amount, booking.ReceiptNumber);
            return answer.ToArray();
        }

        private void EndOfDay(MemoryStream answer)
        {
            List<Booking> period = journal.Skip(periodStart).ToList();
            periodStart = journal.Count;
            long total = period.Sum(b => b.Kind == "Kartenzahlung" ? b.Amount : -b.Amount);
            var lines = new List<string> { "Kassen-Schnitt", "Terminal-ID " + terminalId };
            lines.AddRange(period.GroupBy(b => b.Kind).Select(kind => kind.Key + " " + kind.Count() + " Stk " + Money(kind.Sum(b => b.Amount))));
            lines.Add("Summe " + Money(total));
            lines.Add("TA-Nr " + (++trace).ToString("D6") + " BNr " + receiptNumber.ToString("D4"));
            lines.Add(Now());
            Status(answer, new byte[] { 0x27, 0x00, 0x04 }.Concat(Bcd(Math.Abs(total), 6)).Concat(new byte[] { 0x87 }).Concat(Bcd(receiptNumber, 2)));
            Print(answer, lines);
            Remember(lines, Math.Abs(total), receiptNumber);
        }

        private void Reprint(MemoryStream answer, long from, long to)
        {
            var lines = new List<string> { "U-M-S-A-T-Z", "Terminal-ID " + terminalId, "BNr " + from.ToString("D4") + " bis " + to.ToString("D4") };
            foreach (Booking booking in journal.Where(b => b.ReceiptNumber >= from && b.ReceiptNumber <= to))
            {
                lines.Add(booking.Kind + " " + Money(booking.Amount));
                lines.Add("TA-Nr " + booking.Trace.ToString("D6") + " BNr " + booking.ReceiptNumber.ToString("D4"));
            }
            if (lines.Count == 3)
            {
                lines.Add("Keine Umsätze");
            }
            Print(answer, lines);
        }

        private void Remember(List<string> receipt, long amount, int number)
        {
            lastReceipt = receipt;
            lastAmount = amount;
            lastReceiptNumber = number;
        }

        private static byte[] Refuse(MemoryStream answer, byte code)
        {
            Frame(answer, 0x06, 0x1E, new[] { code });
            return answer.ToArray();
        }

        /// <summary>
        /// An intermediate status (04 FF) while the customer is at the terminal, then the status
        /// information with a TLV container of four bytes in front of the given tags.
        /// </summary>
        private static void Status(MemoryStream answer, IEnumerable<byte> tags)
        {
            Frame(answer, 0x04, 0xFF, new byte[] { 0x17 });
            Frame(answer, 0x04, 0x0F, new byte[] { 0x06, 0x04, 0x14, 0x02, 0x09, 0x78 }.Concat(tags).ToArray());
        }

        /// <summary>Receipt lines and the completion, or the printer's fault.</summary>
        private void Print(MemoryStream answer, List<string> lines)
        {
            if (PrinterFault)
            {
                Frame(answer, 0x06, 0x1E, new byte[] { 0xCC });
                return;
            }
            foreach (string line in lines)
            {
                Frame(answer, 0x06, 0xD1, Encode(line));
            }
            Frame(answer, 0x06, 0x0F, new byte[0]);
        }

        private static void Frame(MemoryStream answer, byte cla, byte ins, byte[] data)
        {
            answer.Write(new[] { cla, ins, (byte)data.Length }, 0, 3);
            answer.Write(data, 0, data.Length);
        }

        /// <summary>The terminal's character set: ASCII, with the German umlauts of the 7-bit set (DIN 66003).</summary>
        private static byte[] Encode(string text)
        {
            const string umlauts = "ÄÖÜäöüß";
            byte[] codes = { 0x5B, 0x5C, 0x5D, 0x7B, 0x7C, 0x7D, 0x7E };
            return text.Select(c => umlauts.IndexOf(c) < 0 ? (byte)c : codes[umlauts.IndexOf(c)]).ToArray();
        }

        /// <summary>Packs the decimal digits two per byte: 1250 in 6 bytes is 00 00 00 00 12 50.</summary>
        private static byte[] Bcd(long value, int count)
        {
            string digits = value.ToString("D" + count * 2);
            return Enumerable.Range(0, count).Select(i => Convert.ToByte(digits.Substring(i * 2, 2), 16)).ToArray();
        }

        private static long Number(byte[] data, int offset, int count)
        {
            return long.Parse(BitConverter.ToString(data, offset, count).Replace("-", ""));
        }

        private string Money(long cents)
        {
            return currencyName + " " + (cents < 0 ? "-" : "") + Math.Abs(cents) / 100 + "," + (Math.Abs(cents) % 100).ToString("D2");
        }

        private static string Now()
        {
            return DateTime.Now.ToString("dd.MM.yyyy HH:mm", System.Globalization.CultureInfo.InvariantCulture);
        }
    }
}
